' Turns each user that ListUsers returns into a row, keeping the inherited column list.
Imports Amazon.IdentityManagement.Model
Imports Sydadex.Sql

<NameAttribute("Aws$Users")>
Public Class IAMUsersSydadexView : Inherits AwsSydadexView(Of User)

	Public Overrides Sub FillRows(context As ISharedContext)
		AddRows(Client.IdentityManagement.ListUsers)
	End Sub

End Class

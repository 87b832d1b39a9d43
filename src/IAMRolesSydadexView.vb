' Turns each role that ListRoles returns into a row, keeping the inherited column list.
Imports Amazon.IdentityManagement.Model
Imports Sydadex.Sql

<NameAttribute("Aws$Roles")>
Public Class IAMRolesSydadexView : Inherits AwsSydadexView(Of Role)

	Public Overrides Sub FillRows(context As ISharedContext)
		AddRows(Client.IdentityManagement.ListRoles)
	End Sub

End Class

' Publishes IAM access key metadata from ListAccessKeys as rows, keeping the inherited column
' list.
Imports Amazon.IdentityManagement.Model
Imports Sydadex.Sql

<NameAttribute("Aws$AccessKeys")>
Public Class IAMAccessKeysSydadexView : Inherits AwsSydadexView(Of AccessKeyMetadata)

	Public Overrides Sub FillRows(context As ISharedContext)
		AddRows(Client.IdentityManagement.ListAccessKeys)
	End Sub

End Class

Imports Amazon.IdentityManagement.Model
Imports Sydadex.Sql

<NameAttribute("Aws$Roles")>
Public Class IAMRolesSydadexView : Inherits AwsSydadexView(Of Role)

	Public Overrides Sub FillRows(context As ISharedContext)
		' One row per role. The attached policies are in Aws$AttachedRolePolicies.
		Dim Items = Client.IdentityManagement.ListRoles
		AddRows(Items)
	End Sub

End Class

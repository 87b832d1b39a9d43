' Lists the IAM roles that ListRoles returns, then the managed policies attached to each role. It
' emits one row per role and policy pair, with the owning role name carried beside the policy as a
' RoleName value.
Imports Amazon.IdentityManagement
Imports Amazon.IdentityManagement.Model
Imports Sydadex.Sql

<NameAttribute("Aws$AttachedRolePolicies")>
Public Class AttachedRolePoliciesSydadexView : Inherits AwsSydadexView(Of AttachedPolicyType)

	Public Overrides Sub FillRows(context As ISharedContext)
		Dim cli As IdentityManagementClient = Client.IdentityManagement
		Dim roles = cli.ListRoles
		For Each role In roles
			Dim rolepar = KeyValue("RoleName", role.RoleName)
			For Each policy In cli.AttachedRolePolicies(role)
				AddRow(policy, rolepar)
			Next
		Next
	End Sub

End Class

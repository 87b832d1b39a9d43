' Publishes EC2 security groups as rows, offering every scalar property of SecurityGroup as a
' column.
Imports Amazon.EC2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$EC2SecurityGroups")>
Public Class EC2SecurityGroupsSydadexView : Inherits AwsSydadexView(Of SecurityGroup)

	Public Overrides Sub FillRows(context As ISharedContext)
		AddRows(Client.EC2.DescribeSecurityGroups)
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			' The columns follow the base view's ScalarProperties rather than a hand-written list.
			Return ScalarProperties.Select(Function(p) p.Name)
		End Get
	End Property

End Class

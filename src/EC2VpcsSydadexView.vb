' Publishes each EC2 VPC as a row, exposing all scalar properties of Vpc rather than a hand-picked
' subset of names.
Imports Amazon.EC2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$EC2Vpcs")>
Public Class EC2VpcsSydadexView : Inherits AwsSydadexView(Of Vpc)

	Public Overrides Sub FillRows(context As ISharedContext)
		AddRows(Client.EC2.DescribeVpcs)
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return ScalarProperties.Select(Function(p) p.Name)
		End Get
	End Property

End Class

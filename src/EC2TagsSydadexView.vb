' Lists the EC2 tag descriptions from DescribeTags as rows, using the inherited column list.
Imports Amazon.EC2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$EC2Tags")>
Public Class EC2TagsSydadexView : Inherits AwsSydadexView(Of TagDescription)

	Public Overrides Sub FillRows(context As ISharedContext)
		AddRows(Client.EC2.DescribeTags)
	End Sub

End Class

' Lists Route 53 hosted zones as rows, lifting the comment and private-zone flag out of each
' zone's Config.
Imports Amazon.Route53.Model
Imports Sydadex.Sql

<NameAttribute("Aws$HostedZones")>
Public Class HostedZonesSydadexView : Inherits AwsSydadexView(Of HostedZone)

	Public Overrides Sub FillRows(context As ISharedContext)
		For Each Item In Client.Route53Client.ListHostedZones()
			' The ?. operators let a zone without a Config still get a row, with both values null.
			AddRow(Item,
		   KeyValue("Comment", Item?.Config?.Comment),
		   KeyValue("PrivateZone", Item?.Config?.PrivateZone))
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"Id", "Name", "ResourceRecordSetCount", "CallerReference"}
		End Get
	End Property
End Class

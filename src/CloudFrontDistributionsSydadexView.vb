' Publishes CloudFront distribution summaries as rows, fetched in a single ListDistributions call
' and narrowed to six properties.
Imports Amazon.CloudFront.Model
Imports Sydadex.Sql

<NameAttribute("Aws$CloudFrontDistributions")>
Public Class CloudFrontDistributionsSydadexView : Inherits AwsSydadexView(Of DistributionSummary)

	Public Overrides Sub FillRows(context As ISharedContext)
		' Each returned summary becomes one row, so an empty result produces no rows.
		AddRows(Client.CloudFront.ListDistributions())
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"Id", "Comment", "DomainName", "Status", "Enabled", "ARN"}
		End Get
	End Property

End Class

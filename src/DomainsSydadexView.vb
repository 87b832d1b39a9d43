' Turns each Route 53 domain summary into its own row, keeping the name, expiry, auto-renew flag
' and transfer-lock flag.
Imports Amazon.Route53Domains.Model
Imports Sydadex.Sql

<NameAttribute("Aws$Domains")>
Public Class DomainsSydadexView : Inherits AwsSydadexView(Of DomainSummary)

	Public Overrides Sub FillRows(context As ISharedContext)
		' Rows are added one at a time, in the order ListDomains yields them.
		For Each domain In Client.Route53DomainsClient.ListDomains()
			AddRow(domain)
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"DomainName", "Expiry", "AutoRenew", "TransferLock"}
		End Get
	End Property

End Class

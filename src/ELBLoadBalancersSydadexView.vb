' Emits one row per load balancer from Client.ELB, with its state code flattened into a StateName
' value next to the ten listed properties.
Imports Amazon.ElasticLoadBalancingV2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$LoadBalancers")>
Public Class ELBLoadBalancersSydadexView : Inherits AwsSydadexView(Of LoadBalancer)

	Public Overrides Sub FillRows(context As ISharedContext)

		For Each Item In Client.ELB.LoadBalancers
			' A missing State or Code gives a null StateName rather than an exception, so the row
			' is still added.
			AddRow(Item,
		   KeyValue("StateName", Item.State?.Code?.Value))
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"LoadBalancerArn", "LoadBalancerName", "Scheme", "Type", "VpcId", "CanonicalHostedZoneId", "CreatedTime", "CustomerOwnedIpv4Pool", "DNSName", "IpAddressType"}
		End Get
	End Property
End Class

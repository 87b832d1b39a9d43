' Lists Elastic Load Balancing v2 listeners as rows and adds the ARN of each listener's first
' certificate.
Imports Amazon.ElasticLoadBalancingV2.Model
Imports Sydadex.Sql

<NameAttribute("Aws$Listeners")>
Public Class ELBListenersSydadexView : Inherits AwsSydadexView(Of Listener)

	Public Overrides Sub FillRows(context As ISharedContext)
		For Each Item In Client.ELB.AllListeners
			' Only the first certificate is kept, and a listener with an empty or null list gets a
			' null CertificateArn.
			AddRow(Item,
		   KeyValue("CertificateArn", Item.Certificates?.FirstOrDefault?.CertificateArn))
		Next
	End Sub

	Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
		Get
			Return {"ListenerArn", "LoadBalancerArn", "Port", "Protocol", "SslPolicy"}
		End Get
	End Property
End Class

' Stands in for the AWSSDK.Route53Domains package: the Route 53 Domains call the project makes, handed on over its JSON 1.1 protocol.
Imports Amazon.Route53Domains.Model
Imports Amazon.Runtime

Namespace Amazon.Route53Domains
    Public Class AmazonRoute53DomainsClient
        Private ReadOnly Service As ServiceCall

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            Service = New ServiceCall(credentials, region, "route53domains", "route53domains.{0}.amazonaws.com")
        End Sub

        ''' <summary>
        ''' Unlike the SDK, this call takes no CancellationToken.
        ''' </summary>
        Public Function ListDomainsAsync(request As ListDomainsRequest) As Task(Of ListDomainsResponse)
            Return Service.Json(Of ListDomainsResponse)("Route53Domains_v20140515.ListDomains", request)
        End Function
    End Class
End Namespace

Namespace Amazon.Route53Domains.Model
    Public Class ListDomainsRequest : Inherits AmazonWebServiceRequest
        Public Property Marker As String
        Public Property MaxItems As Integer?
    End Class

    Public Class ListDomainsResponse : Inherits AmazonWebServiceResponse
        Public Property Domains As List(Of DomainSummary)
        Public Property NextPageMarker As String
    End Class

    Public Class DomainSummary
        Public Property AutoRenew As Boolean?
        Public Property DomainName As String
        Public Property Expiry As DateTime?
        Public Property TransferLock As Boolean?
    End Class
End Namespace

Imports Amazon.Route53Domains
Imports Amazon.Route53Domains.Model

''' <summary>
''' Registered domains. Route 53 Domains answers only in North Virginia, whatever the client's region.
''' </summary>
Public Class Route53DomainsClient
    Public ReadOnly Property Client As AmazonRoute53DomainsClient

    Friend Sub New(client As AmazonClient)
        ' Only the credentials of the given AmazonClient are used; its region is ignored.
        _Client = New AmazonRoute53DomainsClient(client.Credentials, Amazon.RegionEndpoint.USEast1)
    End Sub

    Function ListDomains() As List(Of DomainSummary)
        Dim ret As New List(Of DomainSummary)
        Dim request As New ListDomainsRequest
        Do
            Dim resp = Client.ListDomainsAsync(request).SyncResult
            ret.AddRange(resp.Domains.EmptyIfNull)
            ' No IsTruncated check here: the loop ends when NextPageMarker comes back Nothing.
            request.Marker = resp.NextPageMarker
        Loop While request.Marker IsNot Nothing
        Return ret
    End Function
End Class

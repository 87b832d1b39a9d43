' Stands in for the AWSSDK.Route53 package: the Route 53 calls the project makes, handed on over its REST-XML protocol.
Imports Amazon.Route53.Model
Imports Amazon.Runtime

Namespace Amazon.Route53
    Public Class AmazonRoute53Client
        Private ReadOnly Service As ServiceCall

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            Service = New ServiceCall(credentials, region, "route53", "route53.amazonaws.com", True)
        End Sub

        Public Function ListHostedZonesAsync(request As ListHostedZonesRequest) As Task(Of ListHostedZonesResponse)
            Return Service.RestGet(Of ListHostedZonesResponse)("/2013-04-01/hostedzone", New Dictionary(Of String, String) From {{"marker", request.Marker}, {"maxitems", request.MaxItems}})
        End Function

        ''' <summary>HostedZoneId may carry the /hostedzone/ prefix that HostedZone.Id has.</summary>
        Public Function ListResourceRecordSetsAsync(request As ListResourceRecordSetsRequest) As Task(Of ListResourceRecordSetsResponse)
            ' A request with no HostedZoneId fails here with a NullReferenceException from Split.
            ' The SDK reports the missing required field before sending.
            Return Service.RestGet(Of ListResourceRecordSetsResponse)($"/2013-04-01/hostedzone/{request.HostedZoneId.Split("/"c).Last}/rrset", New Dictionary(Of String, String) From {
                {"name", request.StartRecordName}, {"type", request.StartRecordType?.Value}, {"identifier", request.StartRecordIdentifier}, {"maxitems", request.MaxItems}})
        End Function
    End Class

    ''' <summary>
    ''' RRType and the two classes below lack the SDK's shared values, such as RRType.A or
    ''' RRType.CNAME, and its implicit conversion from String. A record type must be made with New
    ''' RRType("A") or compared through Value.
    ''' </summary>
    Public Class RRType : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class ResourceRecordSetFailover : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class ResourceRecordSetRegion : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class
End Namespace

Namespace Amazon.Route53.Model
    Public Class ListHostedZonesRequest : Inherits AmazonWebServiceRequest
        Public Property Marker As String
        Public Property MaxItems As String
    End Class

    Public Class ListHostedZonesResponse : Inherits AmazonWebServiceResponse
        Public Property HostedZones As List(Of HostedZone)
        Public Property IsTruncated As Boolean?
        Public Property Marker As String
        Public Property MaxItems As String
        Public Property NextMarker As String
    End Class

    Public Class HostedZone
        Public Property CallerReference As String
        Public Property Config As HostedZoneConfig
        Public Property Id As String
        Public Property Name As String
        Public Property ResourceRecordSetCount As Long?
    End Class

    Public Class HostedZoneConfig
        Public Property Comment As String
        Public Property PrivateZone As Boolean?
    End Class

    Public Class ListResourceRecordSetsRequest : Inherits AmazonWebServiceRequest
        Public Property HostedZoneId As String
        Public Property StartRecordName As String
        Public Property StartRecordType As RRType
        Public Property StartRecordIdentifier As String
        Public Property MaxItems As String
    End Class

    Public Class ListResourceRecordSetsResponse : Inherits AmazonWebServiceResponse
        Public Property ResourceRecordSets As List(Of ResourceRecordSet)
        Public Property IsTruncated As Boolean?
        Public Property NextRecordName As String
        Public Property NextRecordType As RRType
        Public Property NextRecordIdentifier As String
        Public Property MaxItems As String
    End Class

    Public Class ResourceRecordSet
        Public Property AliasTarget As AliasTarget
        Public Property Failover As ResourceRecordSetFailover
        Public Property GeoLocation As GeoLocation
        Public Property HealthCheckId As String
        Public Property MultiValueAnswer As Boolean?
        Public Property Name As String
        Public Property Region As ResourceRecordSetRegion
        Public Property ResourceRecords As List(Of ResourceRecord)
        Public Property SetIdentifier As String
        Public Property TrafficPolicyInstanceId As String
        Public Property TTL As Long?
        Public Property Type As RRType
        Public Property Weight As Long?
    End Class

    Public Class AliasTarget
        Public Property DNSName As String
        Public Property EvaluateTargetHealth As Boolean?
        Public Property HostedZoneId As String
    End Class

    Public Class GeoLocation
        Public Property ContinentCode As String
        Public Property CountryCode As String
        Public Property SubdivisionCode As String
    End Class

    Public Class ResourceRecord
        Public Property Value As String
    End Class
End Namespace

Imports Amazon.Route53
Imports Amazon.Route53.Model

Public Class Route53Client
    Public ReadOnly Property Client As AmazonRoute53Client

    Friend Sub New(client As AmazonClient)
        _Client = New AmazonRoute53Client(client.Credentials, client.Region)
    End Sub

    Function ListHostedZones() As List(Of HostedZone)
        Dim ret As New List(Of HostedZone)
        Dim request As New ListHostedZonesRequest
        Do
            Dim resp = Client.ListHostedZonesAsync(request).SyncResult
            ret.AddRange(resp.HostedZones.EmptyIfNull)
            ' The next page is named by NextMarker; Marker in the answer only echoes the request.
            request.Marker = If(resp.IsTruncated, resp.NextMarker, Nothing)
        Loop While request.Marker IsNot Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Pages go on from the next record's name, type and identifier while IsTruncated.
    ''' </summary>
    Function ListResourceRecordSets(zone As HostedZone) As List(Of ResourceRecordSet)
        Dim ret As New List(Of ResourceRecordSet)
        Dim request As New ListResourceRecordSetsRequest With {.HostedZoneId = zone.Id}
        ' Declared outside the loop because Loop While reads IsTruncated from the last answer.
        Dim resp As ListResourceRecordSetsResponse
        Do
            resp = Client.ListResourceRecordSetsAsync(request).SyncResult
            ret.AddRange(resp.ResourceRecordSets.EmptyIfNull)
            ' The next page starts at the first record not yet returned, named by the three Next
            ' values; StartRecordIdentifier matters only for records with a set identifier.
            request.StartRecordName = resp.NextRecordName
            request.StartRecordType = resp.NextRecordType
            request.StartRecordIdentifier = resp.NextRecordIdentifier
        Loop While resp.IsTruncated
        Return ret
    End Function
End Class

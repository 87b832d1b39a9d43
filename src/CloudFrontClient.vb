' Holds a CloudFront SDK client built from the shared AmazonClient's credentials and region, and
' lists the account's distributions through it.
Imports Sydadex.Sql

Public Class CloudFrontClient
    Private ReadOnly AmazonClient As AmazonClient

    Public ReadOnly Property Client As Amazon.CloudFront.AmazonCloudFrontClient

    Friend Sub New(client As AmazonClient)
        Me.AmazonClient = client
        _Client = New Amazon.CloudFront.AmazonCloudFrontClient(client.Credentials, client.Region)
    End Sub

    Function ListDistributions() As IEnumerable(Of Amazon.CloudFront.Model.DistributionSummary)
        Dim req As New Amazon.CloudFront.Model.ListDistributionsRequest
        ' Sends one request with no marker set and returns the items of the distribution list in
        ' that response.
        Dim resp As Amazon.CloudFront.Model.ListDistributionsResponse = Client.ListDistributionsAsync(req).SyncResult
        Return resp.DistributionList.Items
    End Function
End Class

' Stands in for the AWSSDK.CloudFront package: the CloudFront call the project makes, handed on over its REST-XML protocol.
Imports Amazon.CloudFront.Model
Imports Amazon.Runtime

Namespace Amazon.CloudFront
    ''' <summary>
    ''' Unlike the AWS SDK client, which covers all of CloudFront and is IDisposable, this stub
    ''' offers only ListDistributionsAsync.
    ''' </summary>
    Public Class AmazonCloudFrontClient
        Private ReadOnly Service As ServiceCall

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            Service = New ServiceCall(credentials, region, "cloudfront", "cloudfront.amazonaws.com", True)
        End Sub

        ''' <summary>
        ''' This takes no CancellationToken parameter, unlike the SDK method.
        ''' </summary>
        Public Async Function ListDistributionsAsync(request As ListDistributionsRequest) As Task(Of ListDistributionsResponse)
            Dim list = Await Service.RestGet(Of DistributionList)("/2020-05-31/distribution", New Dictionary(Of String, String) From {{"Marker", request.Marker}, {"MaxItems", request.MaxItems}})
            Return New ListDistributionsResponse With {.DistributionList = list, .HttpStatusCode = Net.HttpStatusCode.OK}
        End Function
    End Class
End Namespace

Namespace Amazon.CloudFront.Model
    Public Class ListDistributionsRequest : Inherits AmazonWebServiceRequest
        Public Property Marker As String
        Public Property MaxItems As String
    End Class

    Public Class ListDistributionsResponse : Inherits AmazonWebServiceResponse
        Public Property DistributionList As DistributionList
    End Class

    Public Class DistributionList
        Public Property IsTruncated As Boolean?
        Public Property Items As List(Of DistributionSummary)
        Public Property Marker As String
        Public Property MaxItems As Integer?
        Public Property NextMarker As String
        Public Property Quantity As Integer?
    End Class

    Public Class DistributionSummary
        Public Property ARN As String
        Public Property Comment As String
        Public Property DomainName As String
        Public Property Enabled As Boolean?
        Public Property Id As String
        Public Property LastModifiedTime As DateTime?
        Public Property Status As String
    End Class
End Namespace

Imports Amazon.ElasticBeanstalk
Imports Amazon.ElasticBeanstalk.Model

Public Class ElasticBeanstalkClient
    Public ReadOnly Property Client As AmazonElasticBeanstalkClient

    Friend Sub New(client As AmazonClient)
        ' The SDK client takes its credentials and region from the shared AmazonClient.
        _Client = New AmazonElasticBeanstalkClient(client.Credentials, client.Region)
    End Sub

    Function DescribeApplications() As List(Of ApplicationDescription)
        ' This is a single call with no paging. A missing list gives an empty result.
        Return Client.DescribeApplicationsAsync(New DescribeApplicationsRequest).SyncResult.Applications.EmptyIfNull.ToList
    End Function

    ''' <summary>
    ''' The environments of every application, followed across pages by NextToken.
    ''' </summary>
    Function ListApplicationEnvironments() As List(Of EnvironmentDescription)
        Dim ret As New List(Of EnvironmentDescription)
        Dim request As New DescribeEnvironmentsRequest
        ' The request names no application, so environments of every application are returned.
        ' NextToken is copied into the request until a response gives Nothing.
        Do
            Dim resp = Client.DescribeEnvironmentsAsync(request).SyncResult
            ret.AddRange(resp.Environments.EmptyIfNull)
            request.NextToken = resp.NextToken
        Loop While request.NextToken IsNot Nothing
        Return ret
    End Function

    Function EnvironmentResources(environment As EnvironmentDescription) As EnvironmentResourceDescription
        Dim request As New DescribeEnvironmentResourcesRequest With {.EnvironmentId = environment.EnvironmentId}
        ' The resources are asked for one environment, by its id.
        Return Client.DescribeEnvironmentResourcesAsync(request).SyncResult.EnvironmentResources
    End Function

    Function DescribePlatform(platformArn As String) As PlatformDescription
        Dim request As New DescribePlatformVersionRequest With {.PlatformArn = platformArn}
        ' The platform is looked up by its ARN, which callers take from an environment.
        Return Client.DescribePlatformVersionAsync(request).SyncResult.PlatformDescription
    End Function
End Class

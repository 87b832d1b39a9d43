' Stands in for the AWSSDK.ElasticBeanstalk package: the describe calls the project makes, answered from the JSON file named by ELASTICBEANSTALK_DATA_FILE.
Imports System.Net
Imports System.Text.Json
Imports Amazon.ElasticBeanstalk.Model
Imports Amazon.Runtime

Namespace Amazon.ElasticBeanstalk
    ''' <summary>
    ''' The file holds Applications, Environments, EnvironmentResources and Platforms: arrays of the model types, by the
    ''' SDK's property names. No file stands for an account with nothing in Elastic Beanstalk.
    ''' </summary>
    Public Class AmazonElasticBeanstalkClient
        Private ReadOnly DataFile As String

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            ' Credentials and region are ignored: the AWS SDK client signs each call and sends it
            ' to Elastic Beanstalk in that region, while this one only reads the data file.
            DataFile = Environment.GetEnvironmentVariable("ELASTICBEANSTALK_DATA_FILE")
        End Sub

        Private Class Account
            Public Property Applications As New List(Of ApplicationDescription)
            Public Property Environments As New List(Of EnvironmentDescription)
            Public Property EnvironmentResources As New List(Of EnvironmentResourceDescription)
            Public Property Platforms As New List(Of PlatformDescription)
        End Class

        Private Function Load() As Account
            ' The file is read again on each call, so edits show up in the next call; the AWS SDK
            ' client returns live account data instead.
            If String.IsNullOrEmpty(DataFile) OrElse Not IO.File.Exists(DataFile) Then Return New Account
            Using doc = JsonDocument.Parse(IO.File.ReadAllText(DataFile))
                Return DirectCast(ServiceCall.Map(GetType(Account), ServiceCall.FromJson("Account", doc.RootElement)), Account)
            End Using
        End Function

        Private Shared Function InvalidParameter(message As String) As AmazonServiceException
            ' The request id is a new random Guid, where an AWS SDK exception carries the id the
            ' service sent back.
            Return New AmazonServiceException(message, ErrorType.Sender, "InvalidParameterValue", Guid.NewGuid.ToString, HttpStatusCode.BadRequest)
        End Function

        Public Function DescribeApplicationsAsync(request As DescribeApplicationsRequest) As Task(Of DescribeApplicationsResponse)
            Return Task.Run(Function() New DescribeApplicationsResponse With {.HttpStatusCode = HttpStatusCode.OK,
                .Applications = Load().Applications.Where(Function(a) request.ApplicationNames Is Nothing OrElse request.ApplicationNames.Contains(a.ApplicationName)).ToList})
        End Function

        Public Function DescribeEnvironmentsAsync(request As DescribeEnvironmentsRequest) As Task(Of DescribeEnvironmentsResponse)
            Return Task.Run(Function() New DescribeEnvironmentsResponse With {.HttpStatusCode = HttpStatusCode.OK,
                .Environments = Load().Environments.Where(Function(e) (request.ApplicationName Is Nothing OrElse e.ApplicationName = request.ApplicationName) AndAlso
                    (request.EnvironmentIds Is Nothing OrElse request.EnvironmentIds.Contains(e.EnvironmentId)) AndAlso
                    (request.EnvironmentNames Is Nothing OrElse request.EnvironmentNames.Contains(e.EnvironmentName))).ToList})
        End Function

        ''' <summary>By EnvironmentId, else EnvironmentName; an environment with no entry in EnvironmentResources has none.</summary>
        Public Function DescribeEnvironmentResourcesAsync(request As DescribeEnvironmentResourcesRequest) As Task(Of DescribeEnvironmentResourcesResponse)
            Return Task.Run(Function()
                                Dim data = Load()
                                Dim env = data.Environments.FirstOrDefault(Function(e) If(request.EnvironmentId IsNot Nothing, e.EnvironmentId = request.EnvironmentId, e.EnvironmentName = request.EnvironmentName))
                                If env Is Nothing Then Throw InvalidParameter($"No Environment found for {If(request.EnvironmentId IsNot Nothing, "EnvironmentId = '" & request.EnvironmentId, "EnvironmentName = '" & request.EnvironmentName)}'.")
                                Dim resources = If(data.EnvironmentResources.FirstOrDefault(Function(r) r.EnvironmentName = env.EnvironmentName), New EnvironmentResourceDescription With {.EnvironmentName = env.EnvironmentName})
                                Return New DescribeEnvironmentResourcesResponse With {.EnvironmentResources = resources, .HttpStatusCode = HttpStatusCode.OK}
                            End Function)
        End Function

        Public Function DescribePlatformVersionAsync(request As DescribePlatformVersionRequest) As Task(Of DescribePlatformVersionResponse)
            Return Task.Run(Function()
                                Dim platform = Load().Platforms.FirstOrDefault(Function(p) p.PlatformArn = request.PlatformArn)
                                If platform Is Nothing Then Throw InvalidParameter($"No Platform found for PlatformArn = '{request.PlatformArn}'.")
                                Return New DescribePlatformVersionResponse With {.PlatformDescription = platform, .HttpStatusCode = HttpStatusCode.OK}
                            End Function)
        End Function
    End Class

    Public Class EnvironmentHealthStatus : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class EnvironmentStatus : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class PlatformStatus : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class
End Namespace

Namespace Amazon.ElasticBeanstalk.Model
    Public Class DescribeApplicationsRequest : Inherits AmazonWebServiceRequest
        Public Property ApplicationNames As List(Of String)
    End Class

    Public Class DescribeApplicationsResponse : Inherits AmazonWebServiceResponse
        Public Property Applications As List(Of ApplicationDescription)
    End Class

    Public Class ApplicationDescription
        Public Property ApplicationArn As String
        Public Property ApplicationName As String
        Public Property DateCreated As DateTime?
        Public Property DateUpdated As DateTime?
        Public Property Description As String
    End Class

    Public Class DescribeEnvironmentsRequest : Inherits AmazonWebServiceRequest
        Public Property ApplicationName As String
        Public Property EnvironmentIds As List(Of String)
        Public Property EnvironmentNames As List(Of String)
        Public Property NextToken As String
    End Class

    ''' <summary>The file's environments come in one page: NextToken stays Nothing.</summary>
    Public Class DescribeEnvironmentsResponse : Inherits AmazonWebServiceResponse
        Public Property Environments As List(Of EnvironmentDescription)
        Public Property NextToken As String
    End Class

    Public Class EnvironmentDescription
        Public Property ApplicationName As String
        Public Property CNAME As String
        Public Property DateCreated As DateTime?
        Public Property DateUpdated As DateTime?
        Public Property Description As String
        Public Property EndpointURL As String
        Public Property EnvironmentArn As String
        Public Property EnvironmentId As String
        Public Property EnvironmentName As String
        Public Property HealthStatus As EnvironmentHealthStatus
        Public Property PlatformArn As String
        Public Property Status As EnvironmentStatus
    End Class

    Public Class DescribeEnvironmentResourcesRequest : Inherits AmazonWebServiceRequest
        Public Property EnvironmentId As String
        Public Property EnvironmentName As String
    End Class

    Public Class DescribeEnvironmentResourcesResponse : Inherits AmazonWebServiceResponse
        Public Property EnvironmentResources As EnvironmentResourceDescription
    End Class

    Public Class EnvironmentResourceDescription
        Public Property AutoScalingGroups As List(Of AutoScalingGroup)
        Public Property EnvironmentName As String
        Public Property Instances As List(Of Instance)
        Public Property LaunchConfigurations As List(Of LaunchConfiguration)
        Public Property LoadBalancers As List(Of LoadBalancer)
    End Class

    Public Class AutoScalingGroup
        Public Property Name As String
    End Class

    Public Class Instance
        Public Property Id As String
    End Class

    Public Class LaunchConfiguration
        Public Property Name As String
    End Class

    Public Class LoadBalancer
        Public Property Name As String
    End Class

    Public Class DescribePlatformVersionRequest : Inherits AmazonWebServiceRequest
        Public Property PlatformArn As String
    End Class

    Public Class DescribePlatformVersionResponse : Inherits AmazonWebServiceResponse
        Public Property PlatformDescription As PlatformDescription
    End Class

    Public Class PlatformDescription
        Public Property DateCreated As DateTime?
        Public Property DateUpdated As DateTime?
        Public Property Description As String
        Public Property Maintainer As String
        Public Property OperatingSystemName As String
        Public Property OperatingSystemVersion As String
        Public Property PlatformArn As String
        Public Property PlatformBranchLifecycleState As String
        Public Property PlatformBranchName As String
        Public Property PlatformCategory As String
        Public Property PlatformLifecycleState As String
        Public Property PlatformName As String
        Public Property PlatformOwner As String
        Public Property PlatformStatus As PlatformStatus
        Public Property PlatformVersion As String
        Public Property SolutionStackName As String
    End Class
End Namespace

' Stands in for the AWSSDK.ElasticLoadBalancingV2 package: the ELBv2 calls the project makes, handed on over its query protocol.
Imports Amazon.ElasticLoadBalancingV2.Model
Imports Amazon.Runtime

Namespace Amazon.ElasticLoadBalancingV2
    ''' <summary>
    ''' Unlike the SDK client, whose calls also take an optional CancellationToken, the methods here
    ''' take only the request, so code that passes a token will not compile against this stub.
    ''' </summary>
    Public Class AmazonElasticLoadBalancingV2Client
        Private ReadOnly Service As ServiceCall

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            Service = New ServiceCall(credentials, region, "elasticloadbalancing", "elasticloadbalancing.{0}.amazonaws.com")
        End Sub

        Public Function DescribeLoadBalancersAsync(request As DescribeLoadBalancersRequest) As Task(Of DescribeLoadBalancersResponse)
            Return Service.Query(Of DescribeLoadBalancersResponse)("DescribeLoadBalancers", "2015-12-01", request)
        End Function

        Public Function DescribeListenersAsync(request As DescribeListenersRequest) As Task(Of DescribeListenersResponse)
            Return Service.Query(Of DescribeListenersResponse)("DescribeListeners", "2015-12-01", request)
        End Function
    End Class

    ''' <summary>
    ''' The SDK gives each constant class named shared values, such as LoadBalancerStateEnum.Active,
    ''' and an implicit conversion from String. The stub classes have only the constructor, so code
    ''' must build values with New or compare them through Value.
    ''' </summary>
    Public Class IpAddressType : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class LoadBalancerSchemeEnum : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class LoadBalancerStateEnum : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class LoadBalancerTypeEnum : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class ProtocolEnum : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class
End Namespace

Namespace Amazon.ElasticLoadBalancingV2.Model
    Public Class DescribeLoadBalancersRequest : Inherits AmazonWebServiceRequest
        Public Property Marker As String
        Public Property PageSize As Integer?
    End Class

    Public Class DescribeLoadBalancersResponse : Inherits AmazonWebServiceResponse
        Public Property LoadBalancers As List(Of LoadBalancer)
        Public Property NextMarker As String
    End Class

    Public Class LoadBalancer
        Public Property CanonicalHostedZoneId As String
        Public Property CreatedTime As DateTime?
        Public Property CustomerOwnedIpv4Pool As String
        Public Property DNSName As String
        Public Property IpAddressType As IpAddressType
        Public Property LoadBalancerArn As String
        Public Property LoadBalancerName As String
        Public Property Scheme As LoadBalancerSchemeEnum
        Public Property State As LoadBalancerState
        Public Property Type As LoadBalancerTypeEnum
        Public Property VpcId As String
    End Class

    Public Class LoadBalancerState
        Public Property Code As LoadBalancerStateEnum
        Public Property Reason As String
    End Class

    Public Class DescribeListenersRequest : Inherits AmazonWebServiceRequest
        Public Property LoadBalancerArn As String
        Public Property Marker As String
        Public Property PageSize As Integer?
    End Class

    Public Class DescribeListenersResponse : Inherits AmazonWebServiceResponse
        Public Property Listeners As List(Of Listener)
        Public Property NextMarker As String
    End Class

    Public Class Listener
        Public Property Certificates As List(Of Certificate)
        Public Property ListenerArn As String
        Public Property LoadBalancerArn As String
        Public Property Port As Integer?
        Public Property Protocol As ProtocolEnum
        Public Property SslPolicy As String
    End Class

    Public Class Certificate
        Public Property CertificateArn As String
        Public Property IsDefault As Boolean?
    End Class
End Namespace

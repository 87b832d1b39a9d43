Imports Amazon
Imports Amazon.Runtime

''' <summary>
''' Credentials and region shared by the service wrappers. Without a key the SDK's default chain
''' (environment, profile) gives the credentials; without a region, AWS_REGION or North Virginia.
''' </summary>
Public Class AmazonClient

    ''' <summary>
    ''' Credentials and Region are fixed at construction, and every wrapper made below reads them
    ''' from this client.
    ''' </summary>
    Public ReadOnly Property Credentials As AWSCredentials
    Public ReadOnly Property Region As RegionEndpoint

    ''' <summary>
    ''' Wrappers are cached by their type, so there is one per type for the life of this client.
    ''' </summary>
    Private ReadOnly Services As New Dictionary(Of Type, Object)

    Public Sub New(Optional key As IAmazonKey = Nothing, Optional region As String = Nothing)
        ' With no key, the SDK's default resolver supplies credentials. A key with
        ' UseAnonymousAccess sends unsigned requests. Any other key uses its access and secret key
        ' pair.
        If key Is Nothing Then
            _Credentials = Global.Amazon.Runtime.Credentials.DefaultAWSCredentialsIdentityResolver.GetCredentials()
        ElseIf key.UseAnonymousAccess Then
            _Credentials = New AnonymousAWSCredentials
        Else
            _Credentials = New BasicAWSCredentials(key.AccessKey, key.SecretKey)
        End If
        ' The region argument is tried first, then AWS_REGION. When both give nothing, the
        ' description of AmazonRegions.Default, us-east-1, serves as the system name.
        region = If(region.NullIfEmpty, Environment.GetEnvironmentVariable("AWS_REGION").NullIfEmpty)
        _Region = RegionEndpoint.GetBySystemName(If(region, AmazonRegions.Default.DescriptionAttribute))
    End Sub

    ''' <summary>
    ''' Each wrapper is made on first use and kept.
    ''' </summary>
    Private Function Service(Of T)(create As Func(Of T)) As T
        ' The factory runs only when no wrapper of type T is stored, so every later call returns
        ' the same instance. The stored Object is converted back to T on return.
        If Not Services.ContainsKey(GetType(T)) Then Services(GetType(T)) = create()
        Return Services(GetType(T))
    End Function

    Public ReadOnly Property S3 As S3Client
        Get
            ' Each wrapper receives this client and takes its Credentials and Region from it.
            Return Service(Function() New S3Client(Me))
        End Get
    End Property

    Public ReadOnly Property EC2 As EC2Client
        Get
            Return Service(Function() New EC2Client(Me))
        End Get
    End Property

    Public ReadOnly Property IdentityManagement As IdentityManagementClient
        Get
            Return Service(Function() New IdentityManagementClient(Me))
        End Get
    End Property

    Public ReadOnly Property ELB As ELBClient
        Get
            Return Service(Function() New ELBClient(Me))
        End Get
    End Property

    Public ReadOnly Property Route53Client As Route53Client
        Get
            Return Service(Function() New Route53Client(Me))
        End Get
    End Property

    Public ReadOnly Property Route53DomainsClient As Route53DomainsClient
        Get
            Return Service(Function() New Route53DomainsClient(Me))
        End Get
    End Property

    Public ReadOnly Property ElasticBeanstalk As ElasticBeanstalkClient
        Get
            Return Service(Function() New ElasticBeanstalkClient(Me))
        End Get
    End Property

    Public ReadOnly Property CloudFront As CloudFrontClient
        Get
            Return Service(Function() New CloudFrontClient(Me))
        End Get
    End Property

    Public ReadOnly Property SimpleEmail As SimpleEmailClient
        Get
            Return Service(Function() New SimpleEmailClient(Me))
        End Get
    End Property

End Class

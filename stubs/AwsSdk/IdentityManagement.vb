' Stands in for the AWSSDK.IdentityManagement package: the IAM calls the project makes, handed on over IAM's query protocol.
Imports Amazon.IdentityManagement.Model
Imports Amazon.Runtime

Namespace Amazon.IdentityManagement
    ''' <summary>
    ''' Like the other stub clients, this one offers no CancellationToken parameter, which the SDK's
    ''' async calls take as an optional argument.
    ''' </summary>
    Public Class AmazonIdentityManagementServiceClient
        Private ReadOnly Service As ServiceCall

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            Service = New ServiceCall(credentials, region, "iam", "iam.amazonaws.com", True)
        End Sub

        Public Function ListUsersAsync(request As ListUsersRequest) As Task(Of ListUsersResponse)
            Return Service.Query(Of ListUsersResponse)("ListUsers", "2010-05-08", request)
        End Function

        Public Function ListRolesAsync(request As ListRolesRequest) As Task(Of ListRolesResponse)
            Return Service.Query(Of ListRolesResponse)("ListRoles", "2010-05-08", request)
        End Function

        Public Function ListAccessKeysAsync(request As ListAccessKeysRequest) As Task(Of ListAccessKeysResponse)
            Return Service.Query(Of ListAccessKeysResponse)("ListAccessKeys", "2010-05-08", request)
        End Function

        Public Function ListAttachedRolePoliciesAsync(request As ListAttachedRolePoliciesRequest) As Task(Of ListAttachedRolePoliciesResponse)
            Return Service.Query(Of ListAttachedRolePoliciesResponse)("ListAttachedRolePolicies", "2010-05-08", request)
        End Function
    End Class

    ''' <summary>
    ''' The SDK's StatusType has shared values StatusType.Active and StatusType.Inactive and
    ''' converts implicitly from String. This stub has neither, so access key status must be read or
    ''' compared through Value.
    ''' </summary>
    Public Class StatusType : Inherits ConstantClass
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class
End Namespace

Namespace Amazon.IdentityManagement.Model
    Public Class ListUsersRequest : Inherits AmazonWebServiceRequest
        Public Property Marker As String
        Public Property MaxItems As Integer?
    End Class

    Public Class ListUsersResponse : Inherits AmazonWebServiceResponse
        Public Property Users As List(Of User)
        Public Property IsTruncated As Boolean?
        Public Property Marker As String
    End Class

    Public Class User
        Public Property Arn As String
        Public Property CreateDate As DateTime?
        Public Property PasswordLastUsed As DateTime?
        Public Property Path As String
        Public Property UserId As String
        Public Property UserName As String
    End Class

    Public Class ListRolesRequest : Inherits AmazonWebServiceRequest
        Public Property Marker As String
        Public Property MaxItems As Integer?
    End Class

    Public Class ListRolesResponse : Inherits AmazonWebServiceResponse
        Public Property Roles As List(Of Role)
        Public Property IsTruncated As Boolean?
        Public Property Marker As String
    End Class

    Public Class Role
        Public Property Arn As String
        Public Property AssumeRolePolicyDocument As String
        Public Property CreateDate As DateTime?
        Public Property Description As String
        Public Property MaxSessionDuration As Integer?
        Public Property Path As String
        Public Property RoleId As String
        Public Property RoleName As String
    End Class

    Public Class ListAccessKeysRequest : Inherits AmazonWebServiceRequest
        Public Property UserName As String
        Public Property Marker As String
        Public Property MaxItems As Integer?
    End Class

    Public Class ListAccessKeysResponse : Inherits AmazonWebServiceResponse
        Public Property AccessKeyMetadata As List(Of AccessKeyMetadata)
        Public Property IsTruncated As Boolean?
        Public Property Marker As String
    End Class

    Public Class AccessKeyMetadata
        Public Property AccessKeyId As String
        Public Property CreateDate As DateTime?
        Public Property Status As StatusType
        Public Property UserName As String
    End Class

    Public Class ListAttachedRolePoliciesRequest : Inherits AmazonWebServiceRequest
        Public Property RoleName As String
        Public Property Marker As String
        Public Property MaxItems As Integer?
    End Class

    Public Class ListAttachedRolePoliciesResponse : Inherits AmazonWebServiceResponse
        Public Property AttachedPolicies As List(Of AttachedPolicyType)
        Public Property IsTruncated As Boolean?
        Public Property Marker As String
    End Class

    Public Class AttachedPolicyType
        Public Property PolicyArn As String
        Public Property PolicyName As String
    End Class
End Namespace

Imports Amazon.IdentityManagement
Imports Amazon.IdentityManagement.Model

''' <summary>
''' IAM lists, each followed across pages by Marker while IsTruncated.
''' </summary>
Public Class IdentityManagementClient
    Public ReadOnly Property Client As AmazonIdentityManagementServiceClient

    ''' <summary>
    ''' Takes the credentials and region of the given AmazonClient; Client stays public for IAM
    ''' calls this class does not wrap.
    ''' </summary>
    Friend Sub New(client As AmazonClient)
        _Client = New AmazonIdentityManagementServiceClient(client.Credentials, client.Region)
    End Sub

    ''' <summary>
    ''' Every page is read before returning, so the list holds all users; an account with none gives
    ''' an empty list.
    ''' </summary>
    Function ListUsers() As List(Of User)
        Dim ret As New List(Of User)
        Dim request As New ListUsersRequest
        Do
            Dim resp = Client.ListUsersAsync(request).SyncResult
            ret.AddRange(resp.Users.EmptyIfNull)
            ' Marker is cleared unless IsTruncated, which ends the loop; a truncated answer
            ' without a marker also ends it.
            request.Marker = If(resp.IsTruncated, resp.Marker, Nothing)
        Loop While request.Marker IsNot Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Same paging as ListUsers: all pages are gathered into one list before returning.
    ''' </summary>
    Function ListRoles() As List(Of Role)
        Dim ret As New List(Of Role)
        Dim request As New ListRolesRequest
        Do
            Dim resp = Client.ListRolesAsync(request).SyncResult
            ret.AddRange(resp.Roles.EmptyIfNull)
            request.Marker = If(resp.IsTruncated, resp.Marker, Nothing)
        Loop While request.Marker IsNot Nothing
        Return ret
    End Function

    ''' <summary>
    ''' The access keys of every user, not only of the caller.
    ''' </summary>
    Function ListAccessKeys() As List(Of AccessKeyMetadata)
        ' One full ListUsers pass, then one paged ListAccessKeys loop per user, so with 3 users
        ' there are at least 4 request chains; keys are appended in user order.
        Dim ret As New List(Of AccessKeyMetadata)
        For Each user In ListUsers()
            ' A fresh request for each user, so the Marker left by the previous user never carries
            ' over.
            Dim request As New ListAccessKeysRequest With {.UserName = user.UserName}
            Do
                Dim resp = Client.ListAccessKeysAsync(request).SyncResult
                ret.AddRange(resp.AccessKeyMetadata.EmptyIfNull)
                request.Marker = If(resp.IsTruncated, resp.Marker, Nothing)
            Loop While request.Marker IsNot Nothing
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Pages through the managed policies attached to the role named by its RoleName.
    ''' </summary>
    Function AttachedRolePolicies(role As Role) As List(Of AttachedPolicyType)
        Dim ret As New List(Of AttachedPolicyType)
        Dim request As New ListAttachedRolePoliciesRequest With {.RoleName = role.RoleName}
        Do
            Dim resp = Client.ListAttachedRolePoliciesAsync(request).SyncResult
            ret.AddRange(resp.AttachedPolicies.EmptyIfNull)
            request.Marker = If(resp.IsTruncated, resp.Marker, Nothing)
        Loop While request.Marker IsNot Nothing
        Return ret
    End Function
End Class

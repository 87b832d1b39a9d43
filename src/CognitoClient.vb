' Builds a Cognito Identity Provider SDK client from the shared AmazonClient's credentials and
' region and runs user lookups through it, each sending one request and going through SyncResult.
' Lookups either use a caller's access token or use a pool ID with admin rights, and GetEmail
' builds on the admin lookup to pull a single attribute.
Imports Sydadex.Sql

Public Class CognitoClient
    Private ReadOnly AmazonClient As AmazonClient

    Public ReadOnly Property Client As Amazon.CognitoIdentityProvider.AmazonCognitoIdentityProviderClient

    Friend Sub New(client As AmazonClient)
        Me.AmazonClient = client
        _Client = New Amazon.CognitoIdentityProvider.AmazonCognitoIdentityProviderClient(client.Credentials, client.Region)
    End Sub

    Function GetUserAttributes(accessToken As String) As List(Of Amazon.CognitoIdentityProvider.Model.AttributeType)
        Dim request As New Amazon.CognitoIdentityProvider.Model.GetUserRequest With {.AccessToken = accessToken}
        Dim response = Client.GetUserAsync(request).SyncResult
        Return response.UserAttributes
    End Function

    Function ListUsers(userPoolId As String) As List(Of Amazon.CognitoIdentityProvider.Model.UserType)
        Dim request As New Amazon.CognitoIdentityProvider.Model.ListUsersRequest With {.UserPoolId = userPoolId}
        Dim response = Client.ListUsersAsync(request).SyncResult
        Return response.Users
    End Function

    Function AdminGetUser(userPoolId As String, username As String) As Amazon.CognitoIdentityProvider.Model.AdminGetUserResponse
        Dim request As New Amazon.CognitoIdentityProvider.Model.AdminGetUserRequest With {.UserPoolId = userPoolId, .Username = username}
        Try
            Return Client.AdminGetUserAsync(request).SyncResult
        Catch ex As Exception
            ' A failure is rethrown as whatever RelevantException gives for the caught exception,
            ' not the caught exception itself.
            Throw ex.RelevantException
        End Try

    End Function

    Function GetEmail(userPool As Common.CognitoUserPool, username As String) As String
        Dim resp = Me.AdminGetUser(userPool.UserPoolId, username)
        ' Matches the attribute named email exactly. It yields Nothing when the response is
        ' Nothing or has no such attribute, and SingleOrDefault throws if more than one attribute
        ' is named email.
        Return resp?.UserAttributes.EmptyIfNull.Where(Function(att) att.Name = "email").Select(Function(att) att.Value).SingleOrDefault
    End Function

End Class

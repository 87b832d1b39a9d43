Imports System.Runtime.CompilerServices
Imports Octokit

''' <summary>
''' The configured GitHub token and the Octokit client made with it, pointed at GITHUB_API_URL.
''' </summary>
Public Class GitHubToken
	Implements Sydadex.Common.IGitHubToken

	Public ReadOnly Property Token As String Implements Sydadex.Common.IGitHubToken.Token

	Public Shared ReadOnly Property ApiUrl As Uri
		Get
			' The variable is read on each access; when it is unset, the public API address is
			' used.
			Return New Uri(If(Environment.GetEnvironmentVariable("GITHUB_API_URL"), "https://api.github.com/"))
		End Get
	End Property

	Public Sub New(token As String)
		Me.Token = token
	End Sub

	''' <summary>
	''' Built on the connection so that a non-GitHub address is used as given.
	''' </summary>
	Public Function OctokitClient() As GitHubClient
		' The product header is "GitHubToken", and the Connection takes ApiUrl as its base
		' address.
		Dim client As New GitHubClient(New Connection(New ProductHeaderValue("GitHubToken"), ApiUrl))
		' With no token, requests are sent without credentials.
		If Token IsNot Nothing Then client.Credentials = New Credentials(Token)
		Return client
	End Function

	Public Function HasAccessToRepository(fullName As String) As Boolean
		' The name is expected as "owner/name"; without a slash, parts(1) throws.
		Dim parts = fullName.Split("/"c)
		Try
			' Wait wraps failures in AggregateException. Any ApiException, such as not found or
			' forbidden, counts as no access.
			OctokitClient().Repository.Get(parts(0), parts(1)).Wait()
			Return True
		Catch ex As AggregateException When TypeOf ex.InnerException Is ApiException
			Return False
		End Try
	End Function
End Class

Public Module ExtensionesDeGitHubClient
	<Extension>
	Public Function GetAllRepositories(client As GitHubClient) As IEnumerable(Of Repository)
		' This blocks until every repository of the authenticated user is fetched.
		Return client.Repository.GetAllForCurrent().Result
	End Function

	<Extension>
	Public Function GetTopics(client As GitHubClient, repo As Repository) As IEnumerable(Of String)
		Return client.Repository.GetAllTopics(repo.Owner.Login, repo.Name).Result.Names
	End Function

	<Extension>
	Public Function GetCustomProperties(client As GitHubClient, repo As Repository) As IEnumerable(Of CustomPropertyValue)
		Return client.Repository.CustomProperty.GetAll(repo.Owner.Login, repo.Name).Result
	End Function

	<Extension>
	Public Function UpdatedDate(issue As Issue) As Date?
		' The result is Nothing when UpdatedAt is missing; otherwise it is the update time in UTC.
		Return issue.UpdatedAt?.UtcDateTime
	End Function
End Module

Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Text.Json
Imports Sydadex
Imports Sydadex.Common
Imports Sydadex.Sql

Public MustInherit Class GithubGraphql
	Implements IStatic

	Private Shared Assembly As Assembly = Assembly.GetExecutingAssembly

	Public Shared ReadOnly GithubUrl As Uri = "https://api.github.com/graphql".ToUri

	''' <summary>
	''' Returns only the "data" member; if the reply has no "data" property, GetProperty throws
	''' KeyNotFoundException.
	''' </summary>
	Public Shared Function ExecuteQuery(query As String, githubToken As GitHubToken, variables As Variables) As JsonElement
		Return GithubGhaphQL(query, githubToken, variables).GetProperty("data")
	End Function

	Public Shared Function GithubGhaphQL(query As String, githubToken As GitHubToken, Optional variables As Variables = Nothing) As JsonElement
		Dim url = GithubUrl
		Using client As New HttpClient
			' GitHub's API rejects requests that carry no User-Agent header.
			client.DefaultRequestHeaders.Add(HttpRequestHeader.UserAgent, "Sydadex")
			client.DefaultRequestHeaders.Add(HttpRequestHeader.Authorization, $"Bearer {githubToken.Token}".NoTranslate())

			Dim consulta = New Dictionary(Of String, String) From {
				{"query", query}
			}
			' Without variables the body carries only "query".
			If variables IsNot Nothing Then
				consulta.Add("variables", variables.JsonSerialize)
			End If

			' Create a StringContent for the JSON data
			Dim content = consulta.JsonSerialize.ToStringContent(MimeType.Json)

			' Blocks the calling thread until the reply arrives.
			Dim response As HttpResponseMessage = client.PostAsync(url.ToString(), content).Result

			' Only the HTTP status is checked, so a success reply whose body lists GraphQL
			' "errors" is still returned.
			If response.IsSuccessStatusCode Then
				Return response.StringContent.ToJsonElement
			Else
				Throw response.Exception
			End If
		End Using
	End Function

	Public Class Variables
		Public Property Repo As String
		Public Property Owner As String
		Public Property CategoryId As String
		Public Property ProjectId As String
		Public Property Id As Integer?
		Public Property Login As String
		''' <summary>
		''' Unlike the nullable Id, this holds 0 when unset.
		''' </summary>
		Public Property Issue As Integer
	End Class
End Class

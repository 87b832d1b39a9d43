' Produces one row per topic per repository, with owner, name and topic text. Repos scopes the
' read to the configured repository, or to every repository the client returns when owner and name
' are both empty. Each repository is logged as it is read.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Octokit

<Name("Github$RepositoryTopics")>
Public Class GithubRepositoryTopicsSydadexView
	Inherits GithubSydadexView
	Public Sub New()
	End Sub

	Public Sub New(parent As GithubRepositoryTopicsSydadexView, row As DataRow)
		RepositoryOwner = row.GetValueIfExistsColumn(NameOf(RepositoryOwner), parent.RepositoryOwner)
		RepositoryName = row.GetValueIfExistsColumn(NameOf(RepositoryName), parent.RepositoryName)
	End Sub

	Public Overrides Function IndividualTable(context As ISharedContext) As DataTable
		Dim token = GithubToken()
		Dim client = token.OctokitClient
		Dim data As New List(Of Dictionary(Of String, Object))

		For Each repo In Repos(client)
			context.Logger.WriteLine(String.Format("Se leen los Topics de {0}", repo.FullName))

			For Each topic In client.GetTopics(repo)
				data.Add(New Dictionary(Of String, Object) From {
					{"RepositoryOwner", repo.Owner.Login},
					{"RepositoryName", repo.Name},
					{"Topic", topic}
				})
			Next
		Next

		Return data.ToDataTable()
	End Function

	''' <summary>
	''' Repository() is Nothing only when both owner and name are empty, so with just one of them
	''' set a repository is still built.
	''' </summary>
	Private Function Repos(client As GitHubClient) As IEnumerable(Of Octokit.Repository)
		If Repository() IsNot Nothing Then
			Return {Repository().OctokitRepository}
		Else
			Return client.GetAllRepositories
		End If
	End Function
End Class

' Shared base for repository-scoped GitHub views; it holds owner and name and turns them into a
' GithubRepository with the configured token.
Imports Sydadex.Common
Imports Sydadex.Sql

Public MustInherit Class GithubSydadexView
	Inherits DataTableWithDataPropertySydadexView
	Public Property RepositoryOwner As String
	Public Property RepositoryName As String

	Protected Function GithubToken() As GitHubToken
		Return Config.GitHubToken
	End Function

	Protected Function Repository() As GithubRepository
		' Owner "x" with an empty name still yields a repository.
		If String.IsNullOrEmpty(RepositoryOwner) AndAlso String.IsNullOrEmpty(RepositoryName) Then Return Nothing
		Return New GithubRepository(RepositoryOwner, RepositoryName, GithubToken())
	End Function
End Class

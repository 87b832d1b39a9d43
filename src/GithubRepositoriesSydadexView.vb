' Lists every repository that the configured token's Octokit client returns, one DataTable row
' each with owner, name, visibility, feature flags, counts, links and dates. No owner or name
' filter is applied here.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Octokit

<Name("Github$Repositories")>
Public Class GithubRepositoriesSydadexView
	Inherits DataTableSydadexView
	Public Sub New()
	End Sub

	Public Overrides Function Table(context As ISharedContext) As DataTable
		Dim token As GitHubToken = Config.GitHubToken
		Dim rows As New List(Of Dictionary(Of String, Object))

		context.Logger.WriteLine(Sydadex.Common.Language.Literals.GettingRepositoryListParenthesesWithOctokit)
		Dim client = token.OctokitClient
		' The whole enumeration is collected into rows before the table is built, so nothing is
		' returned until every repository has been read.
		For Each item In client.GetAllRepositories()
			rows.Add(New Dictionary(Of String, Object) From {
				{"RepositoryOwner", item.Owner.Login},
				{"RepositoryName", item.Name},
				{"DefaultBranch", item.DefaultBranch},
				{"FullName", item.FullName},
				{"Private", item.Private},
				{"Archived", item.Archived},
				{"Size", item.Size},
				{"HasIssues", item.HasIssues},
				{"HasWiki", item.HasWiki},
				{"HasDiscussions", item.HasDiscussions},
				{"HasPages", item.HasPages},
				{"OpenIssuesCount", item.OpenIssuesCount},
				{"HtmlUrl", item.HtmlUrl},
				{"Url", item.Url},
				{"Language", item.Language},
				{"Homepage", item.Homepage},
				{"CreatedAt", item.CreatedAt},
				{"UpdatedAt", item.UpdatedAt}
			})
		Next

		Return rows.ToDataTable
	End Function
End Class

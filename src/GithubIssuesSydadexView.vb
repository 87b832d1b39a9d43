' Reads every issue of the configured repository, open or closed, into a DataTable with one row
' per issue, and logs before and after the read. Limit caps how many issues are taken, and Since
' can end the read early. The (parent, row) constructor takes each setting from a row column of
' the same name or from the parent.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Octokit

<Name("Github$Issues")>
Public Class GithubIssuesSydadexView
	Inherits GithubSydadexView
	Public Property IncludeBody As Boolean = False
	Public Property Limit As Integer = Integer.MaxValue
	Public Property Since As Date?

	Public Sub New

	End Sub

	Public Sub New(parent As GithubIssuesSydadexView, row As DataRow)
		RepositoryOwner = row.GetValueIfExistsColumn(NameOf(RepositoryOwner), parent.RepositoryOwner)
		RepositoryName = row.GetValueIfExistsColumn(NameOf(RepositoryName), parent.RepositoryName)
		IncludeBody = row.GetValueIfExistsColumn(NameOf(IncludeBody), parent.IncludeBody)
		Limit = row.GetValueIfExistsColumn(Of Integer?)(NameOf(Limit), parent.Limit).Value
		Since = row.GetValueIfExistsColumn(NameOf(Since), parent.Since)
	End Sub

	Public Overrides Function IndividualTable(context As ISharedContext) As DataTable
		Dim data As New List(Of Dictionary(Of String, Object))
		Dim repo = Repository()

		context.Logger.WriteLine(String.Format(Sydadex.Common.Language.Literals.GettingIssuesOfParameterParenthesesWithOctokit, repo.FullName))

		For Each item In repo.GetIssues(ItemStateFilter.All).Take(Limit)
			' The first issue updated before Since is logged and ends the loop, so issues after it
			' in the sequence are not read.
			If Since IsNot Nothing AndAlso item.UpdatedDate < Since Then
				context.Logger.WriteLine($"Se interrumpe la extración. La actualización del issue #{item.Number} es antigua ({item.UpdatedDate})")
				Exit For
			End If

			' Titles are cut to 100 characters, and label names are joined with commas into one
			' text column.
			data.Add(New Dictionary(Of String, Object) From {
				{"RepositoryOwner", repo.RepositoryOwner},
				{"RepositoryName", repo.RepositoryName},
				{"IssueNumber", item.Number},
				{"Id", item.Id},
				{"Title", item.Title.Left(100)},
				{"User", item.User.Login},
				{"Comments", item.Comments},
				{"Labels", item.Labels.Select(Function(l) l.Name).JoinComma},
				{"CreatedAt", item.CreatedAt},
				{"UpdatedAt", item.UpdatedAt},
				{"Locked", item.Locked},
				{"State", item.State.ToString},
				{"Url", item.HtmlUrl}
			})
			' The Body column exists only when IncludeBody is set.
			If IncludeBody Then data.Last.Add("Body", item.Body)
		Next

		context.Logger.WriteLine(String.Format(Sydadex.Common.Language.Literals.ObtainedParameterIssues, data.Count))

		Return data.ToDataTable()
	End Function
End Class

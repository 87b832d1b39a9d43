' Turns a repository's commit history into a DataTable with one row per commit, holding author,
' date, tree, message, hashtags and parents. IndividualTable pulls commits from GetCommits, which
' reads an updated bare mirror or the repository directly depending on UseMirror. While building
' rows it applies Limit and Since. The (parent, row) constructor reads each setting from a row
' column of the same name and keeps the parent's value when that column is absent.
Imports Sydadex.Common
Imports Sydadex.Sql

<Name("Github$Commits")>
Public Class GithubCommitsSydadexView
	Inherits DataTableWithDataPropertySydadexView
	Public Property UseMirror As Boolean
	Public Property RepositoryOwner As String
	Public Property RepositoryName As String
	''' <summary>
	''' Integer.MaxValue makes Take(Limit) read every commit by default.
	''' </summary>
	Public Property Limit As Integer = Integer.MaxValue
	Public Property Since As Date?

	Public Sub New

	End Sub

	Public Sub New(parent As GithubCommitsSydadexView, row As DataRow)
		RepositoryOwner = row.GetValueIfExistsColumn(NameOf(RepositoryOwner), parent.RepositoryOwner)
		RepositoryName = row.GetValueIfExistsColumn(NameOf(RepositoryName), parent.RepositoryName)
		Limit = row.GetValueIfExistsColumn(Of Integer?)(NameOf(Limit), parent.Limit).Value
		Since = row.GetValueIfExistsColumn(NameOf(Since), parent.Since)
		UseMirror = row.GetValueIfExistsColumn(NameOf(UseMirror), parent.UseMirror)
	End Sub

	Protected Function GithubToken() As GitHubToken
		Return Config.GitHubToken
	End Function

	''' <summary>
	''' Unlike GithubSydadexView.Repository, this builds a GithubRepository even when owner and name
	''' are empty.
	''' </summary>
	Protected Function Repository() As GithubRepository
		Return New GithubRepository(RepositoryOwner, RepositoryName, GithubToken())
	End Function

	Public Overrides Function IndividualTable(context As ISharedContext) As DataTable
		Dim recordCount = 0
		Dim fullName$ = $"{RepositoryOwner}/{RepositoryName}"
		Dim itemList As New List(Of Dictionary(Of String, Object))
		For Each item In GetCommits(context).Take(Limit)
			' The first commit dated before Since ends the loop instead of being skipped, so no
			' later commit in the sequence is read.
			If Since IsNot Nothing AndAlso item.Datetime < Since Then Exit For

			itemList.Add(New Dictionary(Of String, Object) From {
				{"RepositoryOwner", RepositoryOwner},
				{"RepositoryName", RepositoryName},
				{"Sha", item.Sha},
				{"Author", item.MailAddress.DisplayName},
				{"Email", item.MailAddress.Address},
				{"Date", item.Datetime},
				{"Tree", item.TreeSha},
				{"Message", item.Message},
				{"Hashtags", item.Message.Hashtags().Join(" ")},
				{"Parents", item.Parents}
			})
			recordCount += 1
			' Progress is logged every 50 rows and the total once after the loop, so 120 commits
			' log 50, then 100, then 120.
			If recordCount Mod 50 = 0 Then context.Logger.WriteLine(Language.Literals.ReadedParameterCommitsOfParameter, recordCount, fullName)
		Next

		context.Logger.WriteLine(Language.Literals.ReadedParameterCommitsOfParameter, recordCount, fullName)

		Return itemList.ToDataTable
	End Function

	Private Function GetCommits(context As EngineContext) As IEnumerable(Of CronodoroCommit)
		Dim repo = Repository()

		If UseMirror Then
			Return repo.GetUpdatedBareRepository(context).AllCronodoroCommits
		Else
			context.Logger.WriteLine(String.Format(Language.Literals.GettingCommitsOfParameterParenthesesWithOctokit, repo.FullName))
			Return repo.AllCronodoroCommits
		End If
	End Function
End Class

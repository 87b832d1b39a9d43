Imports Sydadex.Common
Imports LibGit2Sharp

''' <summary>
''' A bare clone of a repository in a local cache folder, from GITHUB_CLONE_URL + owner/name.git.
''' The clone is made the first time and fetched again on later runs.
''' </summary>
Public Class GithubBareRepository
	Public ReadOnly Property Repo As Repository

	Public Shared ReadOnly Property CloneUrl As String
		Get
			Return If(Environment.GetEnvironmentVariable("GITHUB_CLONE_URL"), "https://github.com/")
		End Get
	End Property

	Public Sub New(source As GithubRepository, folder As String, context As EngineContext)
		Dim options As New FetchOptions
		If source.Token?.Token IsNot Nothing Then
			options.CredentialsProvider = Function(address, user, types) New UsernamePasswordCredentials With {.Username = source.Token.Token, .Password = String.Empty}
		End If
		Dim url = $"{CloneUrl.TrimEnd("/"c)}/{source.FullName}.git"
		If Repository.IsValid(folder) Then
			context.Logger.WriteLine($"Se actualiza la copia de {source.FullName} en {folder}")
		Else
			context.Logger.WriteLine($"Se clona {url} en {folder}")
			Repository.Clone(url, folder, New CloneOptions(options) With {.IsBare = True})
		End If
		Repo = New Repository(folder)
		' The copy always fetches from the clone address in force now.
		Repo.Network.Remotes.Update("origin", Sub(r) r.Url = url)
		Commands.Fetch(Repo, "origin", {"+refs/heads/*:refs/heads/*"}, options, Nothing)
	End Sub

	''' <summary>
	''' The commits reachable from HEAD, newest first.
	''' </summary>
	Private Function Commits() As IEnumerable(Of Commit)
		Return Repo.Commits.QueryBy(New CommitFilter With {.SortBy = CommitSortStrategies.Topological Or CommitSortStrategies.Time})
	End Function

	Public Function AllCronodoroCommits() As IEnumerable(Of CronodoroCommit)
		Return Commits.Select(Function(c) New CronodoroCommit(c))
	End Function

	''' <summary>
	''' Each blob once, at the newest commit that wrote it, newest first.
	''' </summary>
	Public Iterator Function AllRepositoryBlobs() As IEnumerable(Of CronodoroBlob)
		Dim seen As New HashSet(Of String)
		For Each c In Commits()
			For Each change In Repo.Diff.Compare(Of TreeChanges)(c.Parents.FirstOrDefault()?.Tree, c.Tree)
				If change.Exists AndAlso change.Mode <> Mode.GitLink AndAlso seen.Add(change.Oid.Sha) Then
					Yield New CronodoroBlob With {.Blob = change.Oid.Sha, .Size = Repo.ObjectDatabase.RetrieveObjectMetadata(change.Oid).Size,
						.LastCommit = c.Sha, .LastCommitDate = c.Author.When.UtcDateTime, .LastName = IO.Path.GetFileName(change.Path), .LastPath = change.Path}
				End If
			Next
		Next
	End Function

	''' <summary>
	''' The files of the tree of a tree, commit or branch, at every level.
	''' </summary>
	Public Function GetTreeItems(sha As String) As IEnumerable(Of CronodoroTreeItem)
		Return Files(Repo.Lookup(Of Tree)($"{sha}^{{tree}}")).Select(Function(e) New CronodoroTreeItem(e))
	End Function

	Private Shared Iterator Function Files(tree As Tree) As IEnumerable(Of TreeEntry)
		For Each entry In tree
			If entry.TargetType = TreeEntryTargetType.Tree Then
				For Each child In Files(DirectCast(entry.Target, Tree))
					Yield child
				Next
			ElseIf entry.TargetType = TreeEntryTargetType.Blob Then
				Yield entry
			End If
		Next
	End Function
End Class

Imports Sydadex.Common
Imports Octokit

''' <summary>
''' One repository read through Octokit, GraphQL or its local bare mirror.
''' </summary>
Public Class GithubRepository
	Public ReadOnly Property RepositoryOwner As String
	Public ReadOnly Property RepositoryName As String
	Public ReadOnly Property Token As GitHubToken

	Private Const CommentsGraphQL As String = "
                query GetIssueComments($Owner:String!, $Repo:String!, $Issue:Int!) {
                  repository(owner: $Owner, name: $Repo) {
                    issue(number: $Issue) {
                      comments(first:100) {
                        nodes { databaseId, author { login }, bodyText, url, createdAt, updatedAt }
                      }
                    }
                  }
                }"

	Public Sub New(owner As String, name As String, token As GitHubToken)
		RepositoryOwner = owner
		RepositoryName = name
		Me.Token = token
	End Sub

	Public Sub New(fullName As String, token As GitHubToken)
		Me.New(fullName.Split("/"c)(0), fullName.Split("/"c)(1), token)
	End Sub

	Public ReadOnly Property FullName As String
		Get
			Return $"{RepositoryOwner}/{RepositoryName}"
		End Get
	End Property

	Private Function Client() As GitHubClient
		Return Token.OctokitClient
	End Function

	Public Function OctokitRepository() As Repository
		Return Client.Repository.Get(RepositoryOwner, RepositoryName).Result
	End Function

	Public Function OctoBranches() As IEnumerable(Of Branch)
		Return Client.Repository.Branch.GetAll(RepositoryOwner, RepositoryName).Result
	End Function

	''' <summary>
	''' Newest first, one page of 100 at a time, so that a Limit stops the reading.
	''' </summary>
	Public Function AllCronodoroCommits() As IEnumerable(Of CronodoroCommit)
		Dim commits = Client.Repository.Commit
		Return Paged(Function(o) commits.GetAll(RepositoryOwner, RepositoryName, o)).Select(Function(c) New CronodoroCommit(c))
	End Function

	''' <summary>
	''' The files of the tree of a tree, commit or branch, at every level.
	''' </summary>
	Public Function GetTreeItems(sha As String) As IEnumerable(Of CronodoroTreeItem)
		Dim tree = Client.Git.Tree.GetRecursive(RepositoryOwner, RepositoryName, sha).Result
		Return tree.Tree.Where(Function(i) i.Type.Value = TreeType.Blob).Select(Function(i) New CronodoroTreeItem(i))
	End Function

	''' <summary>
	''' Most recently updated first.
	''' </summary>
	Public Function GetIssues(state As ItemStateFilter) As IEnumerable(Of Issue)
		Dim request As New RepositoryIssueRequest With {.State = state, .SortProperty = IssueSort.Updated, .SortDirection = SortDirection.Descending}
		Dim issues = Client.Issue
		Return Paged(Function(o) issues.GetAllForRepository(RepositoryOwner, RepositoryName, request, o))
	End Function

	Public Function GetIssue(number As Integer) As Issue
		Return Client.Issue.Get(RepositoryOwner, RepositoryName, number).Result
	End Function

	Public Function GetComments(issue As Issue) As IEnumerable(Of GithubIssueComment)
		Dim variables As New GithubGraphQL.Variables With {.Owner = RepositoryOwner, .Repo = RepositoryName, .Issue = issue.Number}
		Dim nodes = GithubGraphQL.ExecuteQuery(CommentsGraphQL, Token, variables).GetProperty("repository").GetProperty("issue").GetProperty("comments").GetProperty("nodes")
		Return nodes.EnumerateArray.Select(Function(n) New GithubIssueComment(n, issue.Id)).ToList
	End Function

	Public Function GetDiscussions() As IEnumerable(Of GithubDiscussion)
		Return GithubGraphQL.GetDiscussions(RepositoryOwner, RepositoryName, Token)
	End Function

	''' <summary>
	''' The bare clone of this repository in the local cache, cloned the first time and fetched
	''' on later runs.
	''' </summary>
	Public Function GetUpdatedBareRepository(context As EngineContext) As GithubBareRepository
		Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "GithubMirrors", RepositoryOwner, RepositoryName & ".git")
		Return New GithubBareRepository(Me, folder, context)
	End Function

	''' <summary>
	''' Commits the log to the logs folder of the default branch.
	''' </summary>
	Public Sub CommitLog(log As LogYamlFile)
		Dim location As New GitHubFileLocation With {.RepositoryOwner = RepositoryOwner, .RepositoryName = RepositoryName,
			.Branch = OctokitRepository().DefaultBranch, .Path = $"logs/{log.FileName}"}
		location.WriteText(log.ToYaml)
	End Sub

	Private Shared Iterator Function Paged(Of T)(getPage As Func(Of ApiOptions, Task(Of IReadOnlyList(Of T)))) As IEnumerable(Of T)
		Dim page = 1
		Do
			Dim items = getPage(New ApiOptions With {.PageSize = 100, .PageCount = 1, .StartPage = page}).Result
			For Each item In items
				Yield item
			Next
			If items.Count < 100 Then Exit Do
			page += 1
		Loop
	End Function
End Class

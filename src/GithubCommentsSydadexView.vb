' Lists the comments of one GitHub issue, one row per comment. The issue is fetched first, its
' reported comment count is logged, and then its comments are read. Each row holds the author, the
' dates, the hashtags found in the body text and the URL. The full body text is added when
' IncludeBody is set.
Imports Octokit
Imports Sydadex.Sql
Imports Sydadex.Common

<NameAttribute("Github$Comments")>
Public Class GithubCommentsSydadexView
    Inherits GithubSydadexView

    Public Property IssueNumber As Integer
    Public Property IncludeBody As Boolean = False

    Public Sub New()
        ' Nothing to do
    End Sub

    ''' <summary>
    ''' Each setting is taken from the row's column of the same name if present, otherwise from the
    ''' parent.
    ''' </summary>
    Public Sub New(ByVal parent As GithubCommentsSydadexView, ByVal row As DataRow)
        RepositoryOwner = row.GetValueIfExistsColumn("RepositoryOwner", parent.RepositoryOwner)
        RepositoryName = row.GetValueIfExistsColumn("RepositoryName", parent.RepositoryName)
        IssueNumber = row.GetValueIfExistsColumn("IssueNumber", parent.IssueNumber)
        IncludeBody = row.GetValueIfExistsColumn("IncludeBody", parent.IncludeBody)
    End Sub

    Public Overrides Function IndividualTable(ByVal context As ISharedContext) As DataTable
        Dim repo As GithubRepository = Repository()
        Dim issue As Issue = repo.GetIssue(IssueNumber)

        Dim lista = New List(Of Dictionary(Of String, Object))
        Dim repoName As String = $"{RepositoryOwner}/{RepositoryName}#{IssueNumber}"
        ' The null-conditional makes the logged count empty when no issue was returned.
        context.Logger.WriteLine(String.Format(Sydadex.Common.Language.Literals.GettingParameterCommentsOfParameterParenthesesWithGraphQl, issue?.Comments, repoName))
        For Each comment In repo.GetComments(issue)
            lista.Add(New Dictionary(Of String, Object) From {
            {"RepositoryOwner", RepositoryOwner},
            {"RepositoryName", RepositoryName},
            {"IssueNumber", issue.Number},
            {"CommentId", comment.CommentId},
            {"IssueId", comment.IssueId},
            {"Author", comment.Author},
            {"Date", comment.Date},
            {"CreationDate", comment.CreationDate},
            {"UpdatedDate", comment.UpdatedDate},
            {"Hashtags", comment.BodyText.Hashtags.Join(" ")},
            {"Url", comment.Url}
           })
            If IncludeBody Then
                ' Appended to the dictionary just added, so only rows built with IncludeBody carry
                ' BodyText.
                lista.Last.Add("BodyText", comment.BodyText)
            End If
        Next

        Return lista.ToDataTable(Nothing)
    End Function
End Class

' Lists the branches of a GitHub repository, one row per branch, with the protection flag and the
' head commit SHA. At most Limit branches are returned. The repository client uses the GitHub
' token from the configuration. The row constructor builds per-row instances that fall back to the
' parent's settings.
Imports Sydadex.Sql
Imports Sydadex.Common

<NameAttribute("Github$Branches")>
Public Class GithubBranchesSydadexView
    Inherits DataTableWithDataPropertySydadexView

    Public Property RepositoryOwner As String
    Public Property RepositoryName As String
    Public Property Limit As Integer = Integer.MaxValue

    Public Sub New()
        ' Nothing to do
    End Sub
    Public Sub New(ByVal parent As GithubBranchesSydadexView, ByVal row As DataRow)
        RepositoryOwner = row.GetValueIfExistsColumn("RepositoryOwner", parent.RepositoryOwner)
        RepositoryName = row.GetValueIfExistsColumn("RepositoryName", parent.RepositoryName)
        Limit = row.GetValueIfExistsColumn(Of Integer?)("Limit", parent.Limit).Value
    End Sub

    Protected Function GithubToken() As GitHubToken
        ' Throws if the configured token is not a GitHubToken.
        Return DirectCast(Config.GitHubToken, GitHubToken)
    End Function

    Protected Function Repository() As GithubRepository
        Return New GithubRepository(RepositoryOwner, RepositoryName, GithubToken())
    End Function

    Public Overrides Function IndividualTable(ByVal context As ISharedContext) As DataTable
        Dim lista = New List(Of Dictionary(Of String, Object))
        Dim repo As GithubRepository = Repository()

        ' The default Limit of Integer.MaxValue places no practical cap on the branch count.
        For Each branch In repo.OctoBranches.Take(Limit)
            lista.Add(New Dictionary(Of String, Object) From {
             {"RepositoryOwner", RepositoryOwner},
             {"RepositoryName", RepositoryName},
             {"Name", branch.Name},
             {"Protected", branch.Protected},
             {"Commit", branch.Commit.Sha}
           })
        Next
        Return lista.ToDataTable(Nothing)
    End Function
End Class

' Sends GraphQL queries to the GitHub API and turns the repository discussions and issues it
' returns into GithubDiscussion objects. GithubGraphQL does the HTTP work: it picks a token, posts
' the query with optional Variables, and returns the parsed response root. GetDiscussions and
' GetIssues supply fixed query text plus owner and repository, then project each node. The URL
' overload of GetDiscussions takes owner and repository from the path and then filters the result.
' ExecuteQuery keeps only the data object.
Imports System.Text.Json
Imports Sydadex.Common
Imports Crono.Sql

Partial Public MustInherit Class GithubGraphQL
    Implements IStatic

    Private Shared Assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

    Public Shared ReadOnly GithubUrl As Uri = New Uri(GitHubToken.ApiUrl, "graphql")

    ''' <summary>
    ''' Fetches only the last 100 discussions, each with up to 10 labels; the aliases rename
    ''' createdAt and updatedAt in the returned JSON.
    ''' </summary>
    Private Const DiscussionsGraphQL As String =
    "
                query GetArticleList($Owner:String!, $Repo:String!) {
                    repository(owner: $Owner, name: $Repo) {
                      discussions(last:100){ 
                        nodes {
                          id, 
                          labels(last:10) {nodes {name, color, description} },
                          category {name, id, slug, description},
                          author {
                            login
                            avatarUrl,
                            ... on User {
                              name
                            }
                          },
                          body,
                          title, 
                          number,
                          url, 
                          closed,
                          creationDate: createdAt, 
                          updatedDate: updatedAt
                        }
                      }
                    }
                }"

    Private Const IssuesGraphQL As String =
    "
                query GetIssuesList($Owner:String!, $Repo:String!)  {
                  repository(owner: $Owner, name: $Repo) {
                      issues(last:100){ 
                        nodes {
                          id, 
                          labels(last:10) {nodes {name, color, description} },
                          author {
                            login
                            avatarUrl,
                            ... on User {
                              name
                            }
                          },
                          title,
                          closed,
                          closedDate: closedAt, 
                          number,
                          url, 
                          body,
                          bodyText,
                          bodyHTML,
                          creationDate: createdAt, 
                          updatedDate: updatedAt
                        }
                      }
                  }
                }"

    Public Shared Function GithubGraphQL(query As String,
        Optional githubToken As GitHubToken = Nothing,
        Optional variables As Variables = Nothing) As JsonElement

        ' With no token passed, the configured one is used; if that is also missing, the request
        ' goes out without an Authorization header.
        githubToken = githubToken.IfIsNull(Function() CType(Config.GitHubToken, GitHubToken))

        Using client = New Net.Http.HttpClient

            client.DefaultRequestHeaders.AddIfNotExists(Net.HttpRequestHeader.UserAgent, "Crono")
            If githubToken IsNot Nothing Then
                client.DefaultRequestHeaders.AddIfNotExists(Net.HttpRequestHeader.Authorization, String.Format("Bearer {0}", githubToken.Token).NoTranslate)
            End If

            ' The body is a JSON object holding the query text and, only when variables are given,
            ' those variables serialized to a string first.
            Dim args As New Dictionary(Of String, String) From {{"query", query}}
            If variables IsNot Nothing Then
                args.Add("variables", variables.JsonSerialize)
            End If

            Dim content = args.JsonSerialize.ToStringContent(MimeType.Json)

            ' Blocks on the POST and asserts the status before reading; the whole parsed response
            ' is returned, not just its data member.
            Using result = client.PostAsync(GithubUrl.ToString, content).SyncResult
                result.AssertSuccessStatusCode

                Return result.StringContent.ToJsonElement
            End Using
        End Using
    End Function

    Public Shared Function GetDiscussions(discussionsUrl As Uri,
        Optional githubToken As GitHubToken = Nothing) As IEnumerable(Of GithubDiscussion)

        ' Only URLs accepted as GitHub discussion addresses get past here; segment 0 is the owner
        ' and segment 1 the repository.
        NotExpectedException.Assert(discussionsUrl.IsGithubDiscussions, "Problema imprevisto.")

        Dim owner = discussionsUrl.SegmentAt(0)

        Dim list As IEnumerable(Of GithubDiscussion) = GetDiscussions(owner, discussionsUrl.SegmentAt(1), githubToken)
        ' The segment count picks the filter: three returns all fetched discussions, four keeps
        ' the one whose number is segment 3, and five keeps those whose category slug equals
        ' segment 4. Any other count returns Nothing. A four-segment path ending in 12 keeps
        ' discussion 12 only if it is among the last 100.
        If discussionsUrl.SegmentsCount = 3 Then
            Return list
        ElseIf discussionsUrl.SegmentsCount = 4 Then
            Return list.Where(Function(d) d.Number = discussionsUrl.SegmentAt(3).ToInt)
        ElseIf discussionsUrl.SegmentsCount = 5 Then
            Return list.Where(Function(d) d.Category.Slug = discussionsUrl.SegmentAt(4))
        End If

        Return Nothing
    End Function

    Public Shared Function GetDiscussions(owner As String, repoName As String,
        Optional githubToken As GitHubToken = Nothing) As IEnumerable(Of GithubDiscussion)

        Dim variables As New Variables With {.Owner = owner, .Repo = repoName}

        ' The request runs here, before the projection; each node under
        ' data.repository.discussions.nodes then becomes a GithubDiscussion lazily.
        Return GithubGraphQL(DiscussionsGraphQL, githubToken, variables).JsonPath("data.repository.discussions.nodes[*]") _
            .Select(Function(d) New GithubDiscussion(d))
    End Function

    Public Shared Function GetIssues(owner As String, repoName As String, githubToken As GitHubToken) As IEnumerable(Of GithubDiscussion)

        Dim variables As New Variables With {.Owner = owner, .Repo = repoName}

        ' Issue nodes are read into GithubDiscussion as well; a Nothing token falls back to the
        ' configured one.
        Return GithubGraphQL(IssuesGraphQL, githubToken, variables).JsonPath("data.repository.issues.nodes[*]") _
            .Select(Function(d) New GithubDiscussion(d))
    End Function

    Public Shared Function ExecuteQuery(query As String, githubToken As GitHubToken, variables As Variables) As JsonElement
        Return GithubGraphQL(query, githubToken, variables).GetProperty("data")
    End Function

#Region "Utils"
    Partial Public Class Variables
        Public Property Repo As String
        Public Property Owner As String
        Public Property CategoryId As String
        Public Property Id As Integer?

        Public Property Issue As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Fills properties by reflection: each public property whose name is a key in dic gets
        ''' that string converted to its type through CreateFrom. Properties without a key keep
        ''' their defaults, so Issue stays 0 and Id stays Nothing.
        ''' </summary>
        Public Sub New(dic As StringDictionary(Of String))
            Dim p = Me.GetType().GetProperties()
            For Each pro In p
                If dic.ContainsKey(pro.Name) Then
                    Dim value = pro.PropertyType.CreateFrom(dic(pro.Name), Nothing)
                    pro.SetValue(Me, value)
                End If
            Next
        End Sub

    End Class
#End Region

End Class

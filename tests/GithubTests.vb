Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes
Imports LibGit2Sharp
Imports Sydadex.Common

' The stand-in's data for these tests: bare repositories ghto/alpha (read only) and ghto/work (written), and github.json.
Public Class GithubData
    ''' <summary>
    ''' Holds the SHAs of alpha's main history, newest first as the commit walk from HEAD gives
    ''' them. Index 0 is the "Fix #readme" tip, 1 is the Docs commit (also Dev's tip) and 2 is
    ''' Start.
    ''' </summary>
    Public ReadOnly Shas As New List(Of String)

    ''' <summary>
    ''' Rebuilds both bare repositories from scratch on each run. It then merges this class's ghto
    ''' entries into github.json so that entries of other owners stay intact.
    ''' </summary>
    Public Sub New()
        Dim data = Environment.GetEnvironmentVariable("GITHUB_STANDIN_DATA")
        ' Clears both the repository folder and the mirror cache under the temp path, so no clone
        ' from an earlier run survives into tests that read through a mirror.
        For Each d In {Path.Combine(data, "ghto"), Path.Combine(Path.GetTempPath, "GithubMirrors", "ghto")}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        Using g = Bare(data, "alpha")
            Commit(g, "Start", "2024-01-10", "2024-01-10", "README.md", "hello")
            ' Its author date is older than the Since day the commit tests pass, while its commit
            ' date is newer. A Since filter that stops at the first older commit therefore returns
            ' only the tip, even though the Start commit further down is authored later again.
            Commit(g, "Docs #docs", "2023-12-01", "2024-02-10", "docs/a.txt", "A text", "docs/sub/b.md", "# B")
            ' Dev is branched at the Docs commit, so its tree still has README "hello" (5 bytes)
            ' next to docs/a.txt (6) and docs/sub/b.md (3), the sizes TreeItems expects.
            g.Branches.Add("Dev", g.Head.Tip)
            Commit(g, "Fix #readme", "2024-03-10", "2024-03-10", "README.md", "hello again")
            Shas.AddRange(g.Commits.Select(Function(c) c.Sha))
        End Using
        Using g = Bare(data, "work")
            ' One commit lays out the work tree for the location tests. It has nested d/ files, a
            ' one/ folder with a single file for the delete case, a two/ folder with two files for
            ' the refusal, and a folder whose name holds a space.
            Commit(g, "Start", "2024-01-10", "2024-01-10", "top.txt", "Top", "d/x.txt", "X", "d/y.md", "Y", "d/e/z.txt", "Z", "one/only.txt", "O", "two/p.txt", "P", "two/q.txt", "Q", "s p/k.txt", "K")
        End Using
        Dim file = Path.Combine(data, "github.json")
        ' Starts from the existing database when there is one, so repositories and tokens not
        ' owned by ghto are kept.
        Dim db = If(IO.File.Exists(file), JsonNode.Parse(IO.File.ReadAllText(file)), New JsonObject)
        ' The JSON is written with single quotes. The regex first turns every quoted yyyy-MM-dd
        ' value into a midnight UTC timestamp, and only then are quotes swapped for double quotes.
        ' The regex must run first because its pattern matches the single closing quote.
        Dim mine = JsonNode.Parse(Text.RegularExpressions.Regex.Replace("{'tokens':['standin-token'],'rate_limit':{'core':{'reset':1893456000}},'repositories':[
{'owner':'ghto','name':'alpha','topics':['devops','vb'],'properties':{'team':'core'},'protected_branches':['main'],'issues':[
 {'number':1,'title':'First','body':'Body one','user':'ana','created_at':'2024-01-01','updated_at':'2024-04-01','comments':[
  {'id':501,'user':'bob','body':'Looks good #ok #ship','created_at':'2024-04-01','updated_at':'2024-04-02'},{'id':502,'user':'ana','body':'Done','created_at':'2024-04-03','updated_at':'2024-04-03'}]},
 {'number':2,'title':'Second','state':'closed','user':'bob','created_at':'2024-01-02','updated_at':'2024-03-01'},
 {'number':3,'title':'Third','user':'ana','created_at':'2023-01-01','updated_at':'2023-06-01'},
 {'number':4,'title':'Fourth','state':'closed','user':'ana','created_at':'2024-01-03','updated_at':'2024-02-01'}],'discussions':[
 {'number':1,'title':'Welcome','body':'Hi all','user':'ana','created_at':'2024-01-01','updated_at':'2024-01-02'},
 {'number':2,'title':'An idea','body':'Do it','category':'Ideas','closed':true,'user':'bob','created_at':'2024-02-01','updated_at':'2024-02-02'}]},
{'owner':'ghto','name':'beta','topics':['news'],'properties':{'team':'web'}},{'owner':'ghto','name':'work'}]}", "(\d{4}-\d\d-\d\d)'", "$1T00:00:00Z'").Replace("'", """"))
        ' The token is added only when absent, so repeated runs do not pile up copies.
        If db("tokens") Is Nothing Then db("tokens") = New JsonArray
        If Not db("tokens").AsArray.Any(Function(t) t.ToString = "standin-token") Then db("tokens").AsArray.Add("standin-token")
        db("rate_limit") = mine("rate_limit").DeepClone
        Dim repos = If(db("repositories")?.AsArray, New JsonArray)
        ' The ghto entries are materialized before removal so the array is not changed while it is
        ' being enumerated.
        For Each r In repos.Where(Function(x) x("owner").ToString = "ghto").ToList : repos.Remove(r) : Next
        ' Nodes are cloned because a JsonNode can belong to only one parent, and these already
        ' belong to mine.
        For Each r In mine("repositories").AsArray : repos.Add(r.DeepClone) : Next
        db("repositories") = repos.DeepClone
        IO.File.WriteAllText(file, db.ToJsonString)
    End Sub

    Private Shared Function Bare(data$, name$) As Repository
        ' Points HEAD symbolically at main, so the first Commit finds no tip and later ones follow
        ' main as it moves.
        Dim g As New Repository(Repository.Init(Path.Combine(data, "ghto", name & ".git"), True))
        g.Refs.UpdateTarget("HEAD", "refs/heads/main")
        Return g
    End Function

    ' A commit on main with the given files (path, text, ...), authored and committed on the given days.
    Private Shared Sub Commit(g As Repository, message$, authored$, committed$, ParamArray files$())
        ' The first commit starts from an empty tree with no parent. Later ones start from the
        ' tip's tree, so earlier files stay unless a path is written again.
        Dim tip = g.Head.Tip, td = If(tip Is Nothing, New TreeDefinition, TreeDefinition.From(tip))
        ' files alternates path and text, so pairs are read two at a time.
        For i = 0 To files.Length - 1 Step 2
            td.Add(files(i), g.ObjectDatabase.CreateBlob(New MemoryStream(Encoding.UTF8.GetBytes(files(i + 1)))), Mode.NonExecutableFile)
        Next
        Dim sig = Function(d$) New Signature("Ana", "ana@example.org", DateTimeOffset.Parse(d & "T10:00:00Z"))
        Dim c = g.ObjectDatabase.CreateCommit(sig(authored), sig(committed), message & vbLf, g.ObjectDatabase.CreateTree(td), If(tip Is Nothing, Array.Empty(Of Commit), {tip}), False)
        ' Overwrites main to point at the new commit. HEAD follows because it is symbolic.
        g.Refs.Add("refs/heads/main", c.Id, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one GithubData for the whole class, so the repositories and JSON are prepared once
''' before any test here runs.
''' </summary>
Public Class GithubTests
    Implements IClassFixture(Of GithubData)
    ''' <summary>
    ''' xUnit creates a new instance for each test, so Log holds only the current test's engine
    ''' messages.
    ''' </summary>
    Private ReadOnly Shas As List(Of String), Log As New StringWriter

    Public Sub New(data As GithubData)
        Shas = data.Shas
    End Sub

    ''' <summary>
    ''' Creates the named view from "Key=Value" settings and runs it against an engine that writes
    ''' to Log.
    ''' </summary>
    Private Function Run(name$, ParamArray settings$()) As DataTable
        Return Example.Program.Run(Example.Program.Create(name, settings), New EngineContext(Log))
    End Function

    Private Function Alpha(name$, ParamArray settings$()) As DataTable
        ' Alpha's settings come first, so a later setting of the same name can follow them.
        Return Run(name, {"RepositoryOwner=ghto", "RepositoryName=alpha"}.Concat(settings).ToArray)
    End Function

    Private Shared Function Col(t As DataTable, name$) As String
        ' Joins one column's values with spaces in row order, so an assertion can compare a whole
        ' column at once.
        Return String.Join(" ", t.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString))
    End Function

    Private Shared Function Loc(path$) As GitHubFileLocation
        Return New GitHubFileLocation("github://ghto.work.main/" & path)
    End Function

    Private Shared Function Dir(path$) As GitHubDirectoryLocation
        Return New GitHubDirectoryLocation(New GenericPathString("github://ghto.work.main/" & path))
    End Function

    <Fact> Public Sub RepositoriesListsTheTokensRepositories()
        Dim row = Run("Github$Repositories").Select("FullName = 'ghto/alpha'").Single
        ' Issues 1 and 3 have no closed state in the JSON, which gives an open count of 2 out of
        ' 4.
        Assert.Equal({"main", "2", "False", "True"}, {row("DefaultBranch"), row("OpenIssuesCount"), row("Private"), row("HasIssues")}.Select(Function(v) v.ToString))
    End Sub

    <Fact> Public Sub BranchesGivesEachBranchWithItsTipAndProtection()
        Dim t = Alpha("Github$Branches")
        ' Branch names come out with Dev before main. Only main is listed as protected in the
        ' JSON.
        Assert.Equal("Dev main", Col(t, "Name"))
        Assert.Equal($"{Shas(1)} {Shas(0)}", Col(t, "Commit"))
        Assert.Equal("False True", Col(t, "Protected"))
        Assert.Equal("Dev", Col(Alpha("Github$Branches", "Limit=1"), "Name"))
    End Sub

    <Theory>
    <InlineData(False, "Limit=2", 2)>
    <InlineData(True, "Limit=2", 2)>
    <InlineData(False, "Since=2024-01-01", 1)>
    <InlineData(True, "Since=2024-01-01", 1)>
    Public Sub CommitsNewestFirstCutByLimitOrStoppedAtTheFirstOlderCommit(mirror As Boolean, setting$, count%)
        ' Limit=2 keeps the first two SHAs. Since keeps only the tip, because the Docs commit
        ' behind it is authored before the Since day and the walk stops there.
        Dim t = Alpha("Github$Commits", $"UseMirror={mirror}", setting)
        Assert.Equal(String.Join(" ", Shas.Take(count)), Col(t, "Sha"))
        ' The Hashtags column picks "#readme" out of the message text.
        Assert.Equal("Ana ana@example.org #readme Fix #readme 2024-03-10 10:00", $"{t.Rows(0)("Author")} {t.Rows(0)("Email")} {t.Rows(0)("Hashtags")} {t.Rows(0)("Message")} {CDate(t.Rows(0)("Date")):yyyy-MM-dd HH:mm}")
    End Sub

    <Fact> Public Sub MirrorIsFetchedAgainOnLaterRuns()
        ' The first call creates the mirror. WriteText then commits a new file straight to work's
        ' main, so the second call sees it only if the mirror is fetched again.
        Dim newest = Function() Run("Github$Commits", "RepositoryOwner=ghto", "RepositoryName=work", "UseMirror=True", "Limit=1").Rows(0)("Message").ToString
        newest()
        Loc("w/m.txt").WriteText("m")
        Assert.Equal("Created file `w/m.txt`", newest())
        Assert.Contains("Se actualiza la copia de ghto/work", Log.ToString)
    End Sub

    <Fact> Public Sub CommitsWithDataRowsReadEachRowsRepository()
        Dim csv = Path.GetTempFileName
        ' Each CSV row overrides the settings for one run. Alpha with Limit 2 gives the tip and
        ' Docs. Alpha with the Since day gives just the tip. Work with Limit 1 gives one row, so
        ' there are 4 rows in all.
        File.WriteAllText(csv, $"RepositoryName,Limit,Since,UseMirror{vbLf}alpha,2,2000-01-01,False{vbLf}alpha,9,2024-01-01,True{vbLf}work,1,2000-01-01,False")
        Dim t = Run("Github$Commits", "RepositoryOwner=ghto", "Data=" & csv)
        Assert.Equal("alpha alpha alpha work", Col(t, "RepositoryName"))
        Assert.Equal($"{Shas(0)} {Shas(1)} {Shas(0)}", String.Join(" ", Col(t, "Sha").Split(" ").Take(3)))
    End Sub

    <Fact> Public Sub BlobsFromTheMirrorEachOnceAtItsNewestCommitAndOnlyWithMirror()
        Dim t = Alpha("Github$Blobs", "UseMirror=True")
        ' The README appears twice because its two contents are distinct blobs. "hello again" is
        ' 11 bytes and "hello" is 5. "hello" is reported with the Start commit that introduced it.
        Assert.Equal("README.md docs/a.txt docs/sub/b.md README.md", Col(t, "LastPath"))
        Assert.Equal($"{Shas(0)} {Shas(1)} {Shas(1)} {Shas(2)}", Col(t, "LastCommit"))
        Assert.Equal("11 6 3 5", Col(t, "Size"))
        ' Reading blobs without a mirror raises NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Function() Alpha("Github$Blobs"))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TreeItemsGivesTheFilesOfTheTreeAtEveryLevel(mirror As Boolean)
        Dim t = Alpha("Github$TreeItems", $"UseMirror={mirror}", "Sha=Dev")
        Assert.Equal("README.md docs/a.txt docs/sub/b.md", Col(t, "Path"))
        ' Mode 100644 matches the NonExecutableFile mode the commits were written with.
        Assert.Equal("README.md a.txt b.md|5 6 3|100644 100644 100644", $"{Col(t, "Name")}|{Col(t, "Size")}|{Col(t, "Mode")}")
        Assert.Equal("README.md docs/a.txt", Col(Alpha("Github$TreeItems", $"UseMirror={mirror}", "Sha=Dev", "Limit=2"), "Path"))
    End Sub

    <Theory>
    <InlineData("IncludeBody=True", "1 2 4 3")>
    <InlineData("Limit=2", "1 2")>
    <InlineData("Since=2024-02-15", "1 2")>
    Public Sub IssuesOfAllStatesNewestUpdatedFirst(setting$, numbers$)
        ' The updated stamps order the issues 1, 2, 4, 3, closed ones included. A Since day keeps
        ' only issues 1 and 2, which were updated after it.
        Dim t = Alpha("Github$Issues", setting)
        Assert.Equal(numbers, Col(t, "IssueNumber"))
        Assert.Equal("open closed", $"{t.Rows(0)("State")} {t.Rows(1)("State")}")
        ' The Body column exists only when IncludeBody is set.
        Assert.Equal(If(setting.StartsWith("Include"), "Body one", Nothing), If(t.Columns.Contains("Body"), t.Rows(0)("Body").ToString, Nothing))
    End Sub

    <Fact> Public Sub CommentsOfAnIssueWithHashtagsAndBody()
        Dim t = Alpha("Github$Comments", "IssueNumber=1", "IncludeBody=True")
        Assert.Equal("501 502", Col(t, "CommentId"))
        ' The Date column shows comment 501's updated stamp, which is a day after its creation.
        ' BodyText appears only with IncludeBody.
        Assert.Equal("bob #ok #ship Looks good #ok #ship 2024-04-02", $"{t.Rows(0)("Author")} {t.Rows(0)("Hashtags")} {t.Rows(0)("BodyText")} {CDate(t.Rows(0)("Date")):yyyy-MM-dd}")
        Assert.False(Alpha("Github$Comments", "IssueNumber=1").Columns.Contains("BodyText"))
    End Sub

    <Fact> Public Sub DiscussionsWithBody()
        Dim t = Alpha("Github$Discussions", "IncludeBody=True")
        ' Discussion 1 has no category or closed flag in the JSON, yet it reads as "General" and
        ' False.
        Assert.Equal("1 2|Welcome An idea|General Ideas|Hi all Do it|False True", $"{Col(t, "Number")}|{Col(t, "Title")}|{Col(t, "CategoryName")}|{Col(t, "Body")}|{Col(t, "IsClosed")}")
    End Sub

    <Theory>
    <InlineData("Github$RepositoryTopics", "Topic", "alpha:devops alpha:vb", "beta:news")>
    <InlineData("Github$RepositoryCustomProperties", "Value", "alpha:core", "beta:web")>
    Public Sub TopicsAndCustomPropertiesOfOneOrAllRepositories(view$, column$, one$, other$)
        ' The owner filter drops repositories of other owners that the token may also reach. Work
        ' has no topics or properties, so it adds no rows.
        Dim lines = Function(t As DataTable) String.Join(" ", t.Select("RepositoryOwner = 'ghto'").Select(Function(r) $"{r("RepositoryName")}:{r(column)}"))
        Assert.Equal(one, lines(Alpha(view)))
        Assert.Equal($"{one} {other}", lines(Run(view)))
    End Sub

    <Theory>
    <InlineData("standin-token", 5000)>
    <InlineData(Nothing, 60)>
    Public Sub RateLimitWithAndWithoutToken(token$, limit%)
        ' With a token the core limit reads 5000, and without one it reads 60. The reset seconds
        ' come back as local time.
        Config.GitHubToken = New GitHubToken(token)
        Try
            Dim row = Run("Github$RateLimit").Select("key = 'core'").Single
            Assert.Equal(limit.ToString, row("limit").ToString)
            Assert.Equal(DateTimeOffset.FromUnixTimeSeconds(1893456000).LocalDateTime, row("ResetTime"))
        Finally
            ' Restores the shared configuration so tests that run later do not inherit this token.
            Config.GitHubToken = Nothing
        End Try
    End Sub

    <Fact> Public Sub FileLocationReadsAndGivesNothingForAMissingFile()
        Assert.Equal("X", Encoding.UTF8.GetString(Loc("d/x.txt").ReadAllBytes))
        Assert.Equal("Z", New StreamReader(Loc("d/e/z.txt").ReadStream).ReadToEnd)
        ' A missing file gives Nothing instead of raising.
        Assert.Null(Loc("d/none.txt").ReadAllBytes)
        Assert.Null(Loc("d/none.txt").ReadStream)
    End Sub

    <Fact> Public Sub FileLocationWritesTextBytesAndStreams()
        Dim f = Loc("w/t.txt")
        f.WriteText("one")
        Assert.Equal("one", f.ReadAllText)
        f.WriteText("two")
        Assert.Equal("two", f.ReadAllText)
        Loc("w/b.bin").WriteBytes({1, 2, 3})
        Assert.Equal({1, 2, 3}, Loc("w/b.bin").ReadAllBytes)
        Loc("w/s.txt").WriteStream(New MemoryStream(Encoding.UTF8.GetBytes("S")))
        ' Rewriting w/t.txt replaces its content, and top.txt keeps its original text.
        Assert.Equal("S|two|Top", $"{Loc("w/s.txt").ReadAllText}|{f.ReadAllText}|{Loc("top.txt").ReadAllText}")
    End Sub

    <Fact> Public Sub FileLocationDeleteExistsParentAndReadOnlyState()
        Dim f = Loc("w/del.txt")
        f.WriteText("x")
        Assert.True(f.Exists)
        f.UpdateReadOnlyState()
        Assert.False(f.IsReadOnly)
        f.Delete()
        Assert.False(f.Exists)
        f.UpdateReadOnlyState()
        ' Once the file is deleted, its read-only state reports True.
        Assert.True(f.IsReadOnly)
        Assert.Equal("github://ghto.work.main/d/e/", Loc("d/e/z.txt").ParentDirectory.Localizator)
    End Sub

    <Theory>
    <InlineData(SearchOption.TopDirectoryOnly, "d/x.txt")>
    <InlineData(SearchOption.AllDirectories, "d/e/z.txt d/x.txt")>
    Public Sub DirectoryGetFilesWithAPattern(mode As SearchOption, paths$)
        ' TopDirectoryOnly finds only d/x.txt, and AllDirectories adds d/e/z.txt. d/y.md never
        ' matches "*.txt".
        Assert.Equal(paths, String.Join(" ", Dir("d/").GetFiles("*.txt", mode).Select(Function(f) DirectCast(f, GitHubFileLocation).Path)))
    End Sub

    <Fact> Public Sub DirectoryListsCombinesAndNavigates()
        Dim d = Dir("d/")
        Assert.Equal("d/e/", DirectCast(d.GetDirectories.Single, GitHubDirectoryLocation).Path)
        ' GetAllPaths lists directories with a trailing slash among the files, recursively.
        Assert.Equal("d/e/ d/e/z.txt d/x.txt d/y.md", String.Join(" ", d.GetAllPaths))
        Assert.Equal("Y", d.CombineFile("y.md").ReadAllText)
        Assert.Equal("github://ghto.work.main/d/e/z.txt", d.CombineDirectory("e").GetFiles("*", SearchOption.TopDirectoryOnly).Single.Localizator)
        Dim spaced = Dir("").CombineDirectory("s p")
        Assert.Equal("s p|K", $"{spaced.DirectoryName}|{spaced.GetFiles("*", SearchOption.TopDirectoryOnly).Single.ReadAllText}")
        Assert.True(d.Exists)
        Assert.False(Dir("nope/").Exists)
        Dim parent = DirectCast(d.CombineDirectory("e").ParentDirectory.ParentDirectory, GitHubDirectoryLocation)
        ' Going up twice from d/e/ reaches the root, which reports IsRoot and has no parent.
        Assert.Equal({"github://ghto.work.main/", "True"}, {parent.Localizator, parent.IsRoot.ToString})
        Assert.Null(parent.ParentDirectory)
        ' Listing a missing directory raises SydadexException instead of returning an empty list.
        Assert.Equal("Could not access nope", Assert.Throws(Of SydadexException)(Function() Dir("nope/").GetFiles("*", SearchOption.TopDirectoryOnly)).Message)
    End Sub

    <Fact> Public Sub DirectoryDeletesItsOnlyFileAndRefusesSeveral()
        Dir("one/").Delete()
        Assert.False(Loc("one/only.txt").Exists)
        ' A directory holding two files is refused and both files are kept.
        Assert.Throws(Of NotImplementedException)(Sub() Dir("two/").Delete())
        Assert.True(Loc("two/p.txt").Exists)
    End Sub

    <Theory>
    <InlineData("github://ghto.alpha.main/docs/a.txt")>
    <InlineData("github://ghto.alpha.Dev/docs/a.txt")>
    <InlineData("https://github.com/ghto/alpha/blob/main/docs/a.txt")>
    Public Sub SerializersReadGithubPathsAndBlobUrls(address$)
        Assert.Equal("A text", address.ToFileLocation.ReadAllText)
        ' Removing "/a.txt" turns each address into the docs folder. Dev also has docs/a.txt
        ' because it branches at the Docs commit.
        Assert.Equal("A text", address.Replace("/a.txt", "").ToDirectoryLocation.GetFiles("*.txt", SearchOption.AllDirectories).Single.ReadAllText)
    End Sub

    <Theory>
    <InlineData("", "1 2")>
    <InlineData("/2", "2")>
    <InlineData("/categories/ideas", "2")>
    <InlineData("/categories/ideas/x", Nothing)>
    Public Sub GraphQLDiscussionsByUrl(tail$, numbers$)
        ' The categories slug "ideas" matches category "Ideas". An extra segment after the slug
        ' gives Nothing.
        Dim list = GithubGraphQL.GetDiscussions(New Uri("https://github.com/ghto/alpha/discussions" & tail))
        Assert.Equal(numbers, If(list Is Nothing, Nothing, String.Join(" ", list.Select(Function(d) d.Number))))
    End Sub

    <Fact> Public Sub GraphQLIssuesAndQueries()
        Dim issues = GithubGraphQL.GetIssues("ghto", "alpha", Nothing).ToList
        ' GetIssues returns numbers in ascending order, unlike the Issues view's updated order.
        Assert.Equal("1 2 3 4|False True", $"{String.Join(" ", issues.Select(Function(i) i.Number))}|{issues(0).IsClosed} {issues(1).IsClosed}")
        Assert.Equal("Welcome", GithubGraphQL.GetDiscussions("ghto", "alpha").First.Title)
        Dim data = GithubGraphQL.ExecuteQuery("query { repository(owner: ""ghto"", name: ""beta"") { nameWithOwner } }", Nothing, Nothing)
        Assert.Equal("ghto/beta", data.GetProperty("repository").GetProperty("nameWithOwner").GetString)
    End Sub

    <Theory>
    <InlineData("ghto/work", True)>
    <InlineData("ghto/none", False)>
    Public Sub CommitLogToTheProjectsRepositoryOrTheAudit(repo$, reached As Boolean)
        ' The GUID file name keeps the theory's cases and repeated runs from finding each other's
        ' logs.
        Dim log As New LogYamlFile With {.FileName = $"log-{Guid.NewGuid:N}.yaml"}
        log.Values("a") = 1
        Statics.OperatingSystem.CommitLog(New ProjectConfig With {.RemoteRepositoryFullName = repo}, log)
        Dim f = Loc("logs/" & log.FileName)
        Assert.Equal(If(reached, "a: 1" & vbLf, Nothing), If(f.Exists, f.ReadAllText, Nothing))
        ' When the repository cannot be reached, the log goes to AUDIT_DIR, or to an audit folder
        ' under temp if that variable is not set.
        Dim audit = Path.Combine(If(Environment.GetEnvironmentVariable("AUDIT_DIR"), Path.Combine(Path.GetTempPath, "audit")), log.FileName)
        Assert.Equal(If(reached, Nothing, "a: 1" & vbLf), If(File.Exists(audit), File.ReadAllText(audit), Nothing))
    End Sub
End Class

' Stands in for the GitHub REST API on 127.0.0.1: bare repositories <owner>/<name>.git and github.json in GITHUB_STANDIN_DATA.
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports LibGit2Sharp
Imports Query = System.Collections.Specialized.NameValueCollection

Public Class ApiError
    Inherits Exception
    Public Status As Integer
    Public Sub New(status As Integer, message As String)
        MyBase.New(message)
        Me.Status = status
    End Sub
End Class

Public Module Server
    Public Data, Base, Token As String, Db As JsonObject
    ReadOnly Gate As New Object, Used As New Dictionary(Of String, Integer)
    Dim Link As String, Href As Uri, Relaxed As New JsonSerializerOptions With {.Encoder = Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    Sub Main(args As String())
        Data = Environment.GetEnvironmentVariable("GITHUB_STANDIN_DATA")
        If String.IsNullOrEmpty(Data) Then Throw New ArgumentException("GITHUB_STANDIN_DATA is not set")
        Dim port = If(args.Length > 0, CInt(args(0)), 0)
        If port = 0 Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start() : port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
        End If
        Base = $"http://127.0.0.1:{port}/"
        Dim listener As New HttpListener
        listener.Prefixes.Add(Base)
        listener.Start()
        Console.WriteLine($"Listening on {Base}")
        Do
            Dim ctx = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(ctx))
        Loop
    End Sub

    Sub Serve(ctx As HttpListenerContext)
        SyncLock Gate
            Dim status = 200, body As JsonNode
            Link = Nothing
            Try
                Dim file = IO.Path.Combine(Data, "github.json"), req = ctx.Request, text = New IO.StreamReader(req.InputStream).ReadToEnd
                Db = If(IO.File.Exists(file), JsonNode.Parse(IO.File.ReadAllText(file)).AsObject, New JsonObject)
                Token = req.Headers("Authorization")?.Split(" "c).Last
                ' When github.json has no tokens list, any Authorization value is accepted, while
                ' GitHub answers 401 "Bad credentials" for a token it does not know.
                If Token IsNot Nothing AndAlso Db("tokens") IsNot Nothing AndAlso Not Db("tokens").AsArray.Any(Function(t) t.ToString = Token) Then Throw New ApiError(401, "Bad credentials")
                Href = req.Url
                Dim s = req.Url.AbsolutePath.Replace("/api/v3/", "/").Replace("/api/graphql", "/graphql").Trim("/"c).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray
                Dim kind = If(s(0) = "graphql", "graphql", "core")
                ' Calls are only counted, never refused: once used passes the limit, remaining
                ' stays at zero and requests are still served, whereas GitHub rejects them with
                ' 403 or 429.
                If s(0) <> "rate_limit" Then Used(kind) = Used.GetValueOrDefault(kind) + 1
                Dim input = If(text = "", New JsonObject, JsonNode.Parse(text))
                If s(0) = "rate_limit" Then
                    Dim all As New JsonObject
                    For Each k In {"core", "graphql"}.Union(If(Db("rate_limit")?.AsObject.Select(Function(x) x.Key), Array.Empty(Of String)))
                        all(k) = Rate(k)
                    Next
                    body = O("resources", all, "rate", all("core"))
                ElseIf s(0) = "graphql" Then
                    body = GraphQL.Execute(input)
                ElseIf s(0) = "user" AndAlso s.Length = 2 AndAlso s(1) = "repos" Then
                    ' Without a token this lists the public repositories of every owner in
                    ' github.json. GitHub requires authentication here and lists only what the
                    ' signed-in user can reach.
                    body = Page(Entries().Where(AddressOf Visible).Select(AddressOf RepoJ), req.QueryString)
                ElseIf s(0) = "repos" AndAlso s.Length > 2 Then
                    body = RepoRoute(req.HttpMethod, Entry(s(1), s(2)), s.Skip(3).ToArray, req.QueryString, input, status)
                Else
                    Throw NotFound()
                End If
            Catch e As ApiError
                status = e.Status : body = O("message", e.Message)
            Catch e As Exception
                ' Any other exception, such as a request body that is not valid JSON, becomes a
                ' 500 here, where GitHub answers a malformed body with 400 "Problems parsing
                ' JSON".
                status = 500 : body = O("message", e.Message)
            End Try
            Dim res = ctx.Response, bytes = Encoding.UTF8.GetBytes(body.ToJsonString(Relaxed))
            res.StatusCode = status
            res.ContentType = "application/json; charset=utf-8"
            If Link IsNot Nothing Then res.Headers("Link") = Link
            res.OutputStream.Write(bytes, 0, bytes.Length)
            res.Close()
        End SyncLock
    End Sub

    Function RepoRoute(verb$, e As JsonObject, s As String(), q As Query, input As JsonNode, ByRef status As Integer) As JsonNode
        Dim u = $"{Base}repos/{Str(e, "owner")}/{Str(e, "name")}/", rest = String.Join("/", s.Skip(1)), tail = String.Join("/", s.Skip(2)), all = If(e("issues")?.AsArray.Select(Function(i) i.AsObject), Array.Empty(Of JsonObject))
        If s.Length = 0 Then Return RepoJ(e)
        ' The verb is not checked in this Select, so POST or PATCH on these paths answers as a GET
        ' would, instead of creating or editing as GitHub does.
        Select Case s(0)
            Case "topics" : Return O("names", If(e("topics"), New JsonArray))
            Case "properties" : Return Arr(If(e("properties")?.AsObject.Select(Function(p) O("property_name", p.Key, "value", p.Value)), Array.Empty(Of JsonObject)))
            Case "issues"
                If s.Length = 1 Then Return Page(Issues(all, q).Select(Function(i) IssueJ(e, i)), q)
                Dim issue = all.FirstOrDefault(Function(i) Str(i, "number") = s(1))
                If issue Is Nothing Then Throw NotFound()
                If s.Length = 2 Then Return IssueJ(e, issue)
        End Select
        Using g = Git(e)
            Select Case s(0) & If(s.Length > 1, "/" & s(1), "") & If(verb = "GET", "", " " & verb)
                Case "branches"
                    Return Page(g.Branches.Where(Function(b) Not b.IsRemote).Select(Function(b) O("name", b.FriendlyName, "commit", O("sha", b.Tip.Sha, "url", u & "commits/" & b.Tip.Sha),
                        "protected", If(e("protected_branches")?.AsArray.Any(Function(x) x.ToString = b.FriendlyName), False))), q)
                Case "commits"
                    Dim tip = If(q("sha") Is Nothing, g.Head.Tip, Find(Of Commit)(g, q("sha")))
                    If tip Is Nothing Then Throw New ApiError(409, "Git Repository is empty.")
                    Return Page(g.Commits.QueryBy(New CommitFilter With {.IncludeReachableFrom = tip, .SortBy = CommitSortStrategies.Time}).Select(
                        Function(c) O("sha", c.Sha, "url", u & "commits/" & c.Sha, "commit", GitCommitJ(u, c), "parents", Arr(c.Parents.Select(Function(p) O("sha", p.Sha, "url", u & "commits/" & p.Sha))))), q)
                Case "git/blobs"
                    Dim b = Find(Of Blob)(g, tail)
                    Return O("sha", b.Sha, "size", b.Size, "url", u & "git/blobs/" & b.Sha, "content", Base64(b), "encoding", "base64")
                Case "git/blobs POST"
                    Dim text = Str(input, "content"), b = NewBlob(g, If(Str(input, "encoding") = "base64", Convert.FromBase64String(text), Encoding.UTF8.GetBytes(text)))
                    status = 201 : Return O("sha", b.Sha, "url", u & "git/blobs/" & b.Sha)
                Case "git/trees"
                    ' truncated is always false here, while GitHub sets it when a recursive tree
                    ' exceeds its size limit.
                    Return TreeJ(u, Find(Of Tree)(g, tail & "^{tree}"), q("recursive") IsNot Nothing)
                Case "git/trees POST"
                    Dim td = If(input("base_tree") Is Nothing, New TreeDefinition, TreeDefinition.From(Find(Of Tree)(g, Str(input, "base_tree"))))
                    For Each item In input("tree").AsArray
                        td.Add(Str(item, "path"), Find(Of Blob)(g, Str(item, "sha")), CType(Convert.ToInt32(If(Str(item, "mode"), "100644"), 8), Mode))
                    Next
                    status = 201 : Return TreeJ(u, g.ObjectDatabase.CreateTree(td), False)
                Case "git/commits"
                    Return GitCommitJ(u, Find(Of Commit)(g, tail))
                Case "git/commits POST"
                    Dim parents = If(input("parents")?.AsArray.Select(Function(p) Find(Of Commit)(g, p.ToString)), Array.Empty(Of Commit))
                    Dim c = g.ObjectDatabase.CreateCommit(Sig(input("author")), Sig(If(input("committer"), input("author"))), Str(input, "message"), Find(Of Tree)(g, Str(input, "tree")), parents, False)
                    status = 201 : Return GitCommitJ(u, c)
                ' No case handles "git/refs POST", so creating a reference falls through to 404,
                ' whereas GitHub creates it.
                Case "git/refs", "git/ref"
                    Dim r = g.Refs("refs/" & tail)
                    If r Is Nothing Then Throw NotFound()
                    Return RefJ(u, r)
                Case "git/refs PATCH"
                    Dim r = g.Refs("refs/" & tail), c = Find(Of Commit)(g, Str(input, "sha"))
                    If r Is Nothing Then Throw New ApiError(422, "Reference does not exist")
                    If Not If(input("force")?.GetValue(Of Boolean), False) AndAlso g.ObjectDatabase.FindMergeBase(c, Find(Of Commit)(g, r.TargetIdentifier))?.Sha <> r.TargetIdentifier Then
                        Throw New ApiError(422, "Update is not a fast forward")
                    End If
                    Return RefJ(u, g.Refs.UpdateTarget(r, c.Id))
            End Select
            If s(0) = "contents" Then Return Contents(verb, u, g, rest, q, input, status)
        End Using
        Throw NotFound()
    End Function

    Function Contents(verb$, u$, g As Repository, path$, q As Query, input As JsonNode, ByRef status As Integer) As JsonNode
        If verb = "GET" Then
            Dim ref = If(q("ref"), g.Head.FriendlyName), c = If(g.Head.Tip Is Nothing, Nothing, Find(Of Commit)(g, ref))
            If c Is Nothing Then Throw New ApiError(404, "This repository is empty.")
            Dim entry = If(path = "", Nothing, c(path))
            If path <> "" AndAlso entry Is Nothing Then Throw NotFound()
            If entry IsNot Nothing AndAlso entry.TargetType = TreeEntryTargetType.Blob Then Return ContentJ(u, entry, ref, True)
            Return Arr(If(entry Is Nothing, c.Tree, DirectCast(entry.Target, Tree)).Select(Function(x) ContentJ(u, x, ref, False)))
        End If
        Dim branch = If(Str(input, "branch"), g.Head.FriendlyName), tip = g.Branches(branch)?.Tip
        If tip Is Nothing AndAlso g.Head.Tip IsNot Nothing Then Throw New ApiError(404, $"Branch {branch} not found")
        Dim old = tip?(path), sha = Str(input, "sha"), td = If(tip Is Nothing, New TreeDefinition, TreeDefinition.From(tip))
        If old Is Nothing AndAlso verb = "DELETE" Then Throw NotFound()
        If old IsNot Nothing AndAlso sha Is Nothing Then Throw New ApiError(422, "Invalid request." & vbLf & vbLf & """sha"" wasn't supplied.")
        If old IsNot Nothing AndAlso sha <> old.Target.Sha Then Throw New ApiError(409, $"{path} does not match {sha}")
        If verb = "DELETE" Then
            td.Remove(path)
        Else
            td.Add(path, NewBlob(g, Convert.FromBase64String(Str(input, "content"))), Mode.NonExecutableFile)
        End If
        Dim commit = g.ObjectDatabase.CreateCommit(Sig(input("author")), Sig(If(input("committer"), input("author"))), Str(input, "message"), g.ObjectDatabase.CreateTree(td), If(tip Is Nothing, Array.Empty(Of Commit), {tip}), False)
        If g.Head.Tip Is Nothing Then g.Refs.UpdateTarget("HEAD", "refs/heads/" & branch)
        g.Refs.Add("refs/heads/" & branch, commit.Id, True)
        status = If(old Is Nothing, 201, 200)
        Return O("content", If(verb = "DELETE", Nothing, ContentJ(u, commit(path), branch, False)), "commit", GitCommitJ(u, commit))
    End Function

    Function Issues(list As IEnumerable(Of JsonObject), q As Query) As IEnumerable(Of JsonObject)
        ' Only state, sort and direction are read. GitHub's other issue filters, such as labels,
        ' assignee and since, have no effect here.
        Dim state = If(q("state"), "open"), sort = If(q("sort"), "created")
        list = list.Where(Function(i) state = "all" OrElse If(Str(i, "state"), "open") = state)
        Dim key = Function(i As JsonObject) AsDate(Str(i, sort & "_at"))
        Return If(q("direction") = "asc", list.OrderBy(key), list.OrderByDescending(key))
    End Function

    Function Page(items As IEnumerable(Of JsonObject), q As Query) As JsonArray
        Dim per = Math.Min(100, CInt(If(q("per_page"), "30"))), number = CInt(If(q("page"), "1"))
        Dim list = items.Skip((number - 1) * per).Take(per + 1).ToList
        If list.Count > per Then
            Dim args = Web.HttpUtility.ParseQueryString(Href.Query)
            args("page") = (number + 1).ToString
            ' Only a rel="next" link is written, while GitHub's Link header also carries prev,
            ' first and last where they apply.
            Link = $"<{Href.GetLeftPart(UriPartial.Path)}?{args}>; rel=""next"""
        End If
        Return Arr(list.Take(per))
    End Function

    ' --- helpers and the JSON shapes ---
    Public Function O(ParamArray kv() As Object) As JsonObject
        Dim r As New JsonObject
        For i = 0 To kv.Length - 1 Step 2
            Dim v = kv(i + 1)
            r(CStr(kv(i))) = If(TypeOf v Is JsonNode, DirectCast(v, JsonNode).DeepClone, If(TypeOf v Is DateTimeOffset, DateJ(v), JsonSerializer.SerializeToNode(v)))
        Next
        Return r
    End Function

    Public Function Arr(items As IEnumerable(Of JsonNode)) As JsonArray
        Return New JsonArray(items.Select(Function(x) If(x?.Parent Is Nothing, x, x.DeepClone)).ToArray)
    End Function

    Public Function DateJ(d As DateTimeOffset) As JsonNode
        Return JsonValue.Create(d.UtcDateTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
    End Function

    Public Function Str(n As JsonNode, key$) As String
        Dim v = If(TypeOf n Is JsonObject, n(key), Nothing)
        Return If(v Is Nothing, Nothing, If(v.GetValueKind = JsonValueKind.String, v.GetValue(Of String), v.ToJsonString))
    End Function

    Function AsDate(text$) As DateTimeOffset?
        Return If(text Is Nothing, New DateTimeOffset?, DateTimeOffset.Parse(text, Globalization.CultureInfo.InvariantCulture))
    End Function

    Public Function Stable(text$) As Long
        Dim h As Long = 17
        For Each c In text : h = (h * 31 + AscW(c)) Mod 1000000007 : Next
        Return h
    End Function

    ' The stored fields of src over the defaults in r, but those named in skip.
    Public Function Overlay(r As JsonNode, src As JsonNode, ParamArray skip() As String) As JsonObject
        For Each kv In If(TryCast(src, JsonObject), New JsonObject).Where(Function(x) Not skip.Contains(x.Key))
            r(kv.Key) = kv.Value?.DeepClone
        Next
        Return r
    End Function

    Function NotFound() As ApiError
        Return New ApiError(404, "Not Found")
    End Function

    Function Entries() As IEnumerable(Of JsonObject)
        Return If(Db("repositories")?.AsArray.Select(Function(n) n.AsObject), Array.Empty(Of JsonObject))
    End Function

    Function Visible(e As JsonObject) As Boolean
        ' Any accepted token sees every private repository, while on GitHub access to a private
        ' repository depends on the user the token belongs to.
        Return Token IsNot Nothing OrElse Not If(e("private")?.GetValue(Of Boolean), False)
    End Function

    Public Function Entry(owner$, name$) As JsonObject
        Dim e = Entries().FirstOrDefault(Function(x) Str(x, "owner").ToLower = owner.ToLower AndAlso Str(x, "name").ToLower = name.ToLower)
        If e Is Nothing OrElse Not Visible(e) Then Throw NotFound()
        Return e
    End Function

    Function GitPath(e As JsonObject) As String
        Return IO.Path.Combine(Data, Str(e, "owner"), Str(e, "name") & ".git")
    End Function

    Function Git(e As JsonObject) As Repository
        If Not IO.Directory.Exists(GitPath(e)) Then Throw New ApiError(409, "Git Repository is empty.")
        Return New Repository(GitPath(e))
    End Function

    Function Find(Of T As GitObject)(g As Repository, spec$) As T
        Dim found As T = Nothing
        Try
            found = g.Lookup(Of T)(spec)
        Catch ex As LibGit2SharpException
        End Try
        If found Is Nothing Then Throw NotFound()
        Return found
    End Function

    Function NewBlob(g As Repository, content As Byte()) As Blob
        Return g.ObjectDatabase.CreateBlob(New IO.MemoryStream(content))
    End Function

    Function Base64(b As Blob) As String
        Using m As New IO.MemoryStream
            b.GetContentStream.CopyTo(m)
            Return RegularExpressions.Regex.Replace(Convert.ToBase64String(m.ToArray), ".{1,60}", "$0" & vbLf)
        End Using
    End Function

    Public Function Viewer() As String
        Return If(Str(Db("users")?.AsArray.FirstOrDefault, "login"), Str(Entries().FirstOrDefault, "owner"))
    End Function

    Public Function UserJ(login$) As JsonObject
        If login Is Nothing Then Return Nothing
        Dim r = O("login", login, "id", Stable(login), "node_id", "U_" & login, "avatar_url", $"{Base}avatars/{login}", "type", "User", "name", login)
        Return Overlay(r, Db("users")?.AsArray.FirstOrDefault(Function(x) Str(x, "login") = login))
    End Function

    Function Sig(n As JsonNode) As Signature
        Dim user = UserJ(Viewer())
        Return New Signature(If(Str(n, "name"), Str(user, "name")), If(Str(n, "email"), If(Str(user, "email"), Str(user, "login") & "@users.noreply.github.com")), If(AsDate(Str(n, "date")), DateTimeOffset.Now))
    End Function

    ' Limits and reset from github.json (GitHub's own limits when absent); what this server answered counts as used.
    Public Function Rate(k$) As JsonObject
        Dim r = If(Db("rate_limit")?(k)?.AsObject, New JsonObject)
        Dim limit = If(r("limit")?.GetValue(Of Integer), If(Token Is Nothing, 60, 5000))
        Dim count = If(r("used")?.GetValue(Of Integer), 0) + Used.GetValueOrDefault(k)
        Return O("limit", limit, "used", count, "remaining", Math.Max(0, limit - count), "reset", If(r("reset")?.GetValue(Of Long), (DateTimeOffset.UtcNow.ToUnixTimeSeconds \ 3600 + 1) * 3600))
    End Function

    Public Function RepoJ(e As JsonObject) As JsonObject
        Dim full = Str(e, "owner") & "/" & Str(e, "name"), path = GitPath(e)
        Dim r = O("id", Stable(full), "node_id", "R_" & full, "name", Str(e, "name"), "full_name", full, "owner", UserJ(Str(e, "owner")), "private", False,
                  "html_url", Base & full, "url", $"{Base}repos/{full}", "size", 0,
                  "default_branch", "main", "has_issues", True, "has_wiki", True, "has_pages", False, "has_discussions", False, "archived", False,
                  "open_issues_count", If(e("issues")?.AsArray.Where(Function(i) If(Str(i, "state"), "open") = "open").Count, 0), "topics", If(e("topics"), New JsonArray),
                  "created_at", DateTimeOffset.UnixEpoch, "updated_at", DateTimeOffset.UnixEpoch)
        If IO.Directory.Exists(path) Then
            Using g As New Repository(path)
                r("default_branch") = g.Head.FriendlyName
                r("size") = New IO.DirectoryInfo(path).EnumerateFiles("*", IO.SearchOption.AllDirectories).Sum(Function(f) f.Length) \ 1024
                r("created_at") = DateJ(IO.Directory.GetCreationTimeUtc(path))
                If g.Head.Tip IsNot Nothing Then r("updated_at") = DateJ(g.Head.Tip.Committer.When)
            End Using
        End If
        Return Overlay(r, e, "owner", "issues", "discussions", "properties")
    End Function

    Function GitCommitJ(u$, c As Commit) As JsonObject
        Dim sig = Function(s As Signature) O("name", s.Name, "email", s.Email, "date", s.When)
        Return O("sha", c.Sha, "node_id", "C_" & c.Sha, "url", u & "git/commits/" & c.Sha, "message", c.Message.TrimEnd(ChrW(10)), "author", sig(c.Author),
                 "committer", sig(c.Committer), "tree", O("sha", c.Tree.Sha, "url", u & "git/trees/" & c.Tree.Sha),
                 "parents", Arr(c.Parents.Select(Function(p) O("sha", p.Sha, "url", u & "git/commits/" & p.Sha))))
    End Function

    Function TreeJ(u$, t As Tree, recursive As Boolean) As JsonObject
        Return O("sha", t.Sha, "url", u & "git/trees/" & t.Sha, "tree", Arr(Walk(u, t, recursive)), "truncated", False)
    End Function

    Iterator Function Walk(u$, t As Tree, recursive As Boolean) As IEnumerable(Of JsonNode)
        For Each x In t
            Dim type = If(x.TargetType = TreeEntryTargetType.GitLink, "commit", x.TargetType.ToString.ToLower)
            Dim item = O("path", x.Path.Replace("\"c, "/"c), "mode", Convert.ToString(CInt(x.Mode), 8).PadLeft(6, "0"c), "type", type, "sha", x.Target.Sha, "url", $"{u}git/{type}s/{x.Target.Sha}")
            If TypeOf x.Target Is Blob Then item("size") = DirectCast(x.Target, Blob).Size
            Yield item
            If recursive AndAlso TypeOf x.Target Is Tree Then
                For Each child In Walk(u, x.Target, True) : Yield child : Next
            End If
        Next
    End Function

    Function RefJ(u$, r As Reference) As JsonObject
        Return O("ref", r.CanonicalName, "url", u & "git/" & r.CanonicalName, "object", O("type", "commit", "sha", r.TargetIdentifier, "url", u & "git/commits/" & r.TargetIdentifier))
    End Function

    Function ContentJ(u$, x As TreeEntry, ref$, withContent As Boolean) As JsonObject
        Dim blob = TryCast(x.Target, Blob), path = x.Path.Replace("\"c, "/"c)
        Dim r = O("type", If(blob Is Nothing, "dir", "file"), "name", x.Name,
                  "path", path, "sha", x.Target.Sha, "size", If(blob?.Size, 0), "url", $"{u}contents/{Uri.EscapeDataString(path).Replace("%2F", "/")}?ref={ref}")
        If withContent Then r("content") = Base64(blob) : r("encoding") = "base64"
        Return r
    End Function

    Public Function IssueJ(e As JsonObject, i As JsonObject) As JsonObject
        Dim full = Str(e, "owner") & "/" & Str(e, "name"), n = Str(i, "number")
        Dim r = O("id", Stable(full & "#" & n), "node_id", $"I_{full}#{n}", "number", i("number"), "url", $"{Base}repos/{full}/issues/{n}", "html_url", $"{Base}{full}/issues/{n}",
                  "title", "", "body", Nothing, "user", UserJ(Str(i, "user")), "state", "open", "locked", False, "comments", If(i("comments")?.AsArray.Count, 0),
                  "created_at", Nothing, "updated_at", Nothing, "closed_at", Nothing,
                  "labels", Arr(If(i("labels")?.AsArray, New JsonArray).Select(AddressOf LabelJ)))
        Return Overlay(r, i, "user", "labels", "comments")
    End Function

    Public Function LabelJ(x As JsonNode) As JsonObject
        Dim name = If(Str(x, "name"), x.ToString), r = O("id", Stable(name), "node_id", "LA_" & name, "name", name, "color", "ededed", "description", Nothing)
        Return Overlay(r, TryCast(x, JsonObject))
    End Function

    ' The comments of an issue or discussion in the REST shape.
    Public Function Comments(e As JsonObject, i As JsonObject) As IEnumerable(Of JsonObject)
        Dim full = Str(e, "owner") & "/" & Str(e, "name"), n = Str(i, "number")
        Return If(i("comments")?.AsArray, New JsonArray).Select(
            Function(c, k)
                Dim id = If(Str(c, "id"), Stable($"{full}#{n}/{k}").ToString)
                Dim r = O("id", CLng(id), "node_id", "IC_" & id, "html_url", $"{Base}{full}/issues/{n}#issuecomment-{id}", "body", "", "user", UserJ(Str(c, "user")),
                          "created_at", Nothing, "updated_at", Nothing)
                Return Overlay(r, c, "user")
            End Function)
    End Function
End Module

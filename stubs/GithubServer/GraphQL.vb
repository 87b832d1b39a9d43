' Stands in for GitHub's GraphQL endpoint: runs a query's fields over the repositories, issues, comments and discussions of github.json.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Public Class GqlField
    Public [Alias], Name, OnType As String, Args As New Dictionary(Of String, JsonNode), Sel As List(Of GqlField)
End Class

Public Module GraphQL
    Dim Tokens As List(Of String), Pos As Integer, Vars As JsonObject, Errors As JsonArray

    Function Execute(input As JsonNode) As JsonNode
        If Token Is Nothing Then Throw New ApiError(401, "This endpoint requires you to be authenticated.")
        Dim v = input("variables")
        Vars = If(v Is Nothing, New JsonObject, If(v.GetValueKind = JsonValueKind.String, JsonNode.Parse(v.GetValue(Of String)), v).AsObject)
        Tokens = Regex.Matches(Str(input, "query"), """(?:[^""\\]|\\.)*""|#[^\n]*|\.\.\.|-?\d+|\$?\w+|[{}():]").Select(Function(m) m.Value).Where(Function(t) t(0) <> "#"c).ToList
        ' Everything before the first brace, including the operation keyword, name and variable
        ' definitions, is skipped. A mutation is therefore run as if it were a query, whereas
        ' GitHub executes mutations.
        Pos = Tokens.IndexOf("{")
        Errors = New JsonArray
        Try
            Dim data = Run(ParseSel(), O("__typename", "Query"))
            Return If(Errors.Count = 0, O("data", data), O("data", data, "errors", Errors))
        Catch e As ApiError
            Return O("errors", Arr({O("message", e.Message)}))
        End Try
    End Function

    Function Nxt() As String
        Pos += 1
        Return Tokens(Pos - 1)
    End Function

    ' Fields with aliases, arguments (literals and $variables), selections and inline fragments.
    Function ParseSel() As List(Of GqlField)
        Dim list As New List(Of GqlField)
        Nxt()
        Do While Tokens(Pos) <> "}"
            Dim f As New GqlField
            ' After "...", only an inline fragment with "on Type" is read. A named fragment
            ' spread, which GitHub resolves against its fragment definition, is not looked up
            ' here.
            If Tokens(Pos) = "..." Then
                Nxt()
                If Tokens(Pos) = "on" Then Nxt() : f.OnType = Nxt()
            Else
                f.Name = Nxt()
                If Tokens(Pos) = ":" Then Nxt() : f.Alias = f.Name : f.Name = Nxt()
                If Tokens(Pos) = "(" Then
                    Nxt()
                    Do While Tokens(Pos) <> ")"
                        Dim k = Nxt(), t = Tokens(Pos + 1)
                        Pos += 2
                        f.Args(k) = If(t(0) = "$"c, Vars(t.Substring(1))?.DeepClone, If(t(0) = """"c OrElse Char.IsDigit(t.Last), JsonNode.Parse(t), JsonValue.Create(t)))
                    Loop
                    Nxt()
                End If
            End If
            If Tokens(Pos) = "{" Then f.Sel = ParseSel()
            list.Add(f)
        Loop
        Nxt()
        Return list
    End Function

    Function Run(sel As List(Of GqlField), obj As JsonObject) As JsonObject
        Dim r As New JsonObject
        For Each f In sel
            If f.Name IsNot Nothing Then
                r(If(f.Alias, f.Name)) = Shape(f, Field(obj, f))
            ElseIf f.OnType Is Nothing OrElse f.OnType = Str(obj, "__typename") Then
                For Each kv In Run(f.Sel, obj).ToList : r(kv.Key) = kv.Value?.DeepClone : Next
            End If
        Next
        Return r
    End Function

    Function Arg(f As GqlField, k$) As String
        Return Str(New JsonObject From {{"v", f.Args.GetValueOrDefault(k)?.DeepClone}}, "v")
    End Function

    Function Field(obj As JsonObject, f As GqlField) As JsonNode
        If Str(obj, "__typename") = "Query" AndAlso f.Name = "repository" Then
            Try
                Return RepoG(Entry(Arg(f, "owner"), Arg(f, "name")))
            Catch e As ApiError
                Errors.Add(O("type", "NOT_FOUND", "path", Arr({JsonValue.Create(If(f.Alias, f.Name))}), "message", $"Could not resolve to a Repository with the name '{Arg(f, "owner")}/{Arg(f, "name")}'."))
                Return Nothing
            End Try
        End If
        ' issue(number:), discussion(number:) pick one of the repository's issues or discussions.
        If f.Args.ContainsKey("number") AndAlso obj.ContainsKey(f.Name & "s") Then Return obj(f.Name & "s").AsArray.FirstOrDefault(Function(x) Str(x, "number") = Arg(f, "number"))
        If Not obj.ContainsKey(f.Name) Then Throw New ApiError(200, $"Field '{f.Name}' doesn't exist on type '{Str(obj, "__typename")}'")
        Return obj(f.Name)
    End Function

    ' A list with nodes, totalCount or pageInfo selected is a connection, cut by first: and last:.
    Function Shape(f As GqlField, v As JsonNode) As JsonNode
        If v Is Nothing OrElse f.Sel Is Nothing Then Return v?.DeepClone
        If TypeOf v Is JsonObject Then Return Run(f.Sel, v.AsObject)
        Dim items = v.AsArray.Select(Function(x) x.AsObject).ToList
        If Not f.Sel.Any(Function(s) {"nodes", "totalCount", "pageInfo"}.Contains(s.Name)) Then Return Arr(items.Select(Function(x) Run(f.Sel, x)))
        ' after: and before: are not read and no cursors are returned. A connection with neither
        ' first: nor last: yields every item, whereas GitHub pages by cursor and requires first:
        ' or last: of at most 100.
        Dim first = 0, last = items.Count - 1
        If Arg(f, "first") IsNot Nothing Then last = Math.Min(last, CInt(Arg(f, "first")) - 1)
        If Arg(f, "last") IsNot Nothing Then first = Math.Max(0, last - CInt(Arg(f, "last")) + 1)
        Return Run(f.Sel, O("__typename", "Connection", "totalCount", items.Count, "nodes", Arr(items.Skip(first).Take(last - first + 1)),
                            "pageInfo", O("hasNextPage", last < items.Count - 1, "hasPreviousPage", first > 0)))
    End Function

    ' A REST shape seen from GraphQL: camelCase fields, node_id as id, id as databaseId, html_url as url, user as author.
    Function Gh(rest As JsonObject, type$) As JsonObject
        If rest Is Nothing Then Return Nothing
        Dim r = O("__typename", type), names = {"nodeId", "id", "htmlUrl", "url", "user", "private", "archived", "fullName"}
        For Each kv In rest
            Dim k = Regex.Replace(kv.Key, "_([a-z])", Function(m) m.Groups(1).Value.ToUpper)
            If names.Contains(k) Then k = {"id", "databaseId", "url", "apiUrl", "author", "isPrivate", "isArchived", "nameWithOwner"}(Array.IndexOf(names, k))
            Dim kind = If(k = "author" OrElse k = "owner", "User", If(k = "category", "DiscussionCategory", If(k = "labels", "Label", Nothing)))
            If r.ContainsKey(k) Then Continue For
            r(k) = If(kind Is Nothing, kv.Value?.DeepClone, If(TypeOf kv.Value Is JsonArray, Arr(kv.Value.AsArray.Select(Function(x) Gh(x.AsObject, kind))), Gh(kv.Value?.AsObject, kind)))
        Next
        If r.ContainsKey("body") Then
            r("bodyText") = Markdig.Markdown.ToPlainText(If(Str(r, "body"), "")).TrimEnd
            r("bodyHTML") = Markdig.Markdown.ToHtml(If(Str(r, "body"), ""))
        End If
        If r.ContainsKey("state") Then r("closed") = Str(r, "state") = "closed" : r("state") = Str(r, "state").ToUpper
        Return r
    End Function

    Function RepoG(e As JsonObject) As JsonObject
        Dim r = Gh(RepoJ(e), "Repository")
        r("issues") = Arr(If(e("issues")?.AsArray, New JsonArray).Select(Function(i) IssueG(e, i.AsObject)))
        r("discussions") = Arr(If(e("discussions")?.AsArray, New JsonArray).Select(Function(d) DiscussionG(e, d.AsObject)))
        Return r
    End Function

    Function IssueG(e As JsonObject, i As JsonObject) As JsonObject
        Dim r = Gh(IssueJ(e, i), "Issue")
        r("comments") = Arr(Comments(e, i).Select(Function(c) Gh(c, "IssueComment")))
        Return r
    End Function

    Function DiscussionG(e As JsonObject, d As JsonObject) As JsonObject
        Dim full = Str(e, "owner") & "/" & Str(e, "name"), n = Str(d, "number"), cat = If(Str(d("category"), "name"), If(Str(d, "category"), "General"))
        Dim rest = O("id", Stable($"{full}/discussions/{n}"), "node_id", $"D_{full}/discussions/{n}", "number", d("number"), "title", "", "body", "",
                     "html_url", $"{Base}{full}/discussions/{n}", "user", UserJ(Str(d, "user")), "labels", Arr(If(d("labels")?.AsArray, New JsonArray).Select(AddressOf LabelJ)),
                     "category", O("node_id", "DIC_" & cat, "name", cat, "slug", cat.ToLower.Replace(" ", "-"), "description", Nothing),
                     "closed", False, "closed_at", Nothing, "locked", False, "created_at", Nothing, "updated_at", Nothing)
        Overlay(rest, d, "user", "labels", "category")
        Overlay(rest("category"), TryCast(d("category"), JsonObject))
        Return Gh(rest, "Discussion")
    End Function
End Module

' Stands in for the engine's URI and HTTP helpers.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace Sydadex.Common

    Public Class MimeType
        Public Const Json As String = "application/json"
    End Class

    Public Module UriExtensions

        <Extension> Public Function ToUri(text As String) As Uri
            Return New Uri(text)
        End Function

        <Extension> Public Function ToDirectoryUri(uri As Uri) As Uri
            If uri.AbsolutePath.EndsWith("/") Then Return uri
            Return New UriBuilder(uri) With {.Path = uri.AbsolutePath & "/"}.Uri
        End Function

        <Extension> Public Function UrlDecode(text As String) As String
            Return Uri.UnescapeDataString(text)
        End Function

        <Extension> Public Function PathSegments(uri As Uri) As IEnumerable(Of String)
            Return uri.AbsolutePath.Split("/"c)
        End Function

        <Extension> Public Function SkipEmpties(items As IEnumerable(Of String)) As IEnumerable(Of String)
            Return items.Where(Function(s) s <> "").ToList
        End Function

        ''' <summary>The non-empty path segment at index (zero-based), still escaped; Nothing past the end.</summary>
        <Extension> Public Function SegmentAt(uri As Uri, index As Integer) As String
            Return uri.PathSegments.SkipEmpties.ElementAtOrDefault(index)
        End Function

        <Extension> Public Function SegmentsCount(uri As Uri) As Integer
            Return uri.PathSegments.SkipEmpties.Count
        End Function

        <Extension> Public Function CombineUrl(uri As Uri, relative As String) As Uri
            Return New Uri(uri.ToDirectoryUri, relative)
        End Function

        <Extension> Public Function AddCssQuery(uri As Uri, query As String) As Uri
            Dim own = uri.Query.TrimStart("?"c)
            Dim added = query.TrimStart("?"c)
            Return New UriBuilder(uri) With {.Query = If(own = "", added, $"{own}&{added}")}.Uri
        End Function

        <Extension> Public Function IsFileScheme(uri As Uri) As Boolean
            Return uri.IsAbsoluteUri AndAlso uri.Scheme = Uri.UriSchemeFile
        End Function

        <Extension> Public Function IsHttp(uri As Uri) As Boolean
            Return uri.Scheme = Uri.UriSchemeHttp
        End Function

        <Extension> Public Function IsHttps(uri As Uri) As Boolean
            Return uri.Scheme = Uri.UriSchemeHttps
        End Function

        <Extension> Public Function CustomProtocol(uri As Uri) As CustomProtocols?
            Dim protocol As CustomProtocols
            If [Enum].TryParse(uri.Scheme, True, protocol) AndAlso [Enum].IsDefined(protocol) Then Return protocol
            Return Nothing
        End Function

        Private Function IsGithubPage(uri As Uri) As Boolean
            Return (uri.IsHttps OrElse uri.IsHttp) AndAlso (uri.Host = "github.com" OrElse uri.Host = "www.github.com")
        End Function

        ''' <summary>A repository page of github.com: owner/repo, or owner/repo/blob|tree/branch/path.</summary>
        <Extension> Public Function IsGithubBlob(uri As Uri) As Boolean
            Return IsGithubPage(uri) AndAlso (uri.SegmentsCount = 2 OrElse (uri.SegmentsCount >= 4 AndAlso (uri.SegmentAt(2) = "blob" OrElse uri.SegmentAt(2) = "tree")))
        End Function

        ''' <summary>github.com/owner/repo/discussions[/number or /categories/slug].</summary>
        <Extension> Public Function IsGithubDiscussions(uri As Uri) As Boolean
            Return IsGithubPage(uri) AndAlso uri.SegmentsCount >= 3 AndAlso uri.SegmentAt(2) = "discussions"
        End Function

        ''' <summary>An https address on a host of the Calendas service (a "calendas" host label).</summary>
        <Extension> Public Function IsHttpsCalendasContent(uri As Uri) As Boolean
            Return uri.IsHttps AndAlso uri.Host.Split("."c).Contains("calendas")
        End Function

        ''' <summary>An http(s) address on an amazonaws.com host with an "s3" or "s3-region" label.</summary>
        <Extension> Public Function IsAmazonS3Location(uri As Uri) As Boolean
            Return (uri.IsHttps OrElse uri.IsHttp) AndAlso uri.Host.EndsWith(".amazonaws.com") AndAlso
                uri.Host.Split("."c).Any(Function(label) label = "s3" OrElse label.StartsWith("s3-"))
        End Function

        <Extension> Public Function SyncResult(Of T)(task As Task(Of T)) As T
            Return task.Result
        End Function

        <Extension> Public Sub AssertSuccessStatusCode(response As HttpResponseMessage)
            If response.IsSuccessStatusCode Then Exit Sub
            Throw New HttpRequestException($"{CInt(response.StatusCode)} {response.ReasonPhrase}: {response.StringContent}", Nothing, response.StatusCode)
        End Sub

        <Extension> Public Function StringContent(response As HttpResponseMessage) As String
            Return response.Content.ReadAsStringAsync.Result
        End Function

        <Extension> Public Function ToStringContent(content As String, mediaType As String) As StringContent
            Return New StringContent(content, System.Text.Encoding.UTF8, mediaType)
        End Function

        <Extension> Public Sub AddIfNotExists(headers As HttpRequestHeaders, header As Net.HttpRequestHeader, value As String)
            Dim name = Regex.Replace(header.ToString, "(?<=[a-z])(?=[A-Z])", "-")
            If Not headers.Contains(name) Then headers.TryAddWithoutValidation(name, value)
        End Sub

    End Module

End Namespace

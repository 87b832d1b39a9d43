' Stands in for the engine's http(s) location: read through HttpClient; a folder form for combining addresses.
Imports System.IO
Imports System.Net.Http

Namespace Sydadex.Common

    Public Class UriLocation : Inherits FileLocation : Implements IDirectoryLocation

        Private Shared ReadOnly Client As New HttpClient

        Public Property Uri As Uri

        Public Property HttpHeader As String

        Public Sub New(uri As Uri)
            Me.Uri = uri
        End Sub

        Public Sub New(uri As String)
            Me.New(New Uri(uri))
        End Sub

        Private Function Send(method As HttpMethod) As HttpResponseMessage
            Dim request As New HttpRequestMessage(method, Uri)
            request.Headers.TryAddWithoutValidation("User-Agent", "Sydadex")
            If HttpHeader IsNot Nothing Then
                Dim i = HttpHeader.IndexOf(":"c)
                request.Headers.TryAddWithoutValidation(HttpHeader.Substring(0, i).Trim, HttpHeader.Substring(i + 1).Trim)
            End If
            Return Client.Send(request)
        End Function

        Private Function GetContent() As HttpContent
            Dim response = Send(HttpMethod.Get)
            response.AssertSuccessStatusCode()
            Return response.Content
        End Function

        Public Overrides ReadOnly Property Localizator As String Implements ILocator.Localizator
            Get
                Return Uri.AbsoluteUri
            End Get
        End Property

        Public Overrides ReadOnly Property FileName As String
            Get
                Return Uri.Segments.Last.UrlDecode
            End Get
        End Property

        Public ReadOnly Property DirectoryName As String Implements IDirectoryLocation.DirectoryName
            Get
                Return Uri.Segments.Last.TrimEnd("/"c).UrlDecode
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function ReadAllBytes() As Byte()
            Return GetContent.ReadAsByteArrayAsync.SyncResult
        End Function

        Public Overrides Function ReadStream() As Stream
            Return New MemoryStream(ReadAllBytes)
        End Function

        Public Overrides Function ReadAllText() As String
            Return GetContent.ReadAsStringAsync.SyncResult
        End Function

        Public Overrides Function Exists() As Boolean Implements IDirectoryLocation.Exists
            Using response = Send(HttpMethod.Head)
                Return response.IsSuccessStatusCode
            End Using
        End Function

        Public Overrides Function ParentDirectory() As IDirectoryLocation Implements IDirectoryLocation.ParentDirectory
            Return New UriLocation(New Uri(Uri, If(Uri.AbsolutePath.EndsWith("/"), "..", ".")))
        End Function

        Public Function CombineFile(filePath As String) As FileLocation Implements IDirectoryLocation.CombineFile
            Return New UriLocation(New Uri(Uri.ToDirectoryUri, filePath.TrimStartingSlash))
        End Function

        Public Function CombineDirectory(directoryPath As String) As IDirectoryLocation Implements IDirectoryLocation.CombineDirectory
            Return New UriLocation(New Uri(Uri.ToDirectoryUri, directoryPath.TrimSlashes).ToDirectoryUri)
        End Function

        Public Overrides Sub Delete() Implements IDirectoryLocation.Delete
            Throw Unsupported()
        End Sub

        Public Sub Create() Implements IDirectoryLocation.Create
            Throw Unsupported()
        End Sub

        Public Function GetFiles(pattern As String, mode As SearchOption) As IEnumerable(Of FileLocation) Implements IDirectoryLocation.GetFiles
            Throw Unsupported()
        End Function

        Public Function GetDirectories() As IEnumerable(Of IDirectoryLocation) Implements IDirectoryLocation.GetDirectories
            Throw Unsupported()
        End Function

    End Class

End Namespace

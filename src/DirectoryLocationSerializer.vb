' Wraps an IDirectoryLocation so it can be handed out through IDeserializer. The location can come
' from a path string, a SQL expression, a DirectoryInfo, plain text or a Uri. Paths and URIs are
' sorted by protocol or host into local, GitHub, Calendas, S3 or generic URI locations. GitHub
' blob and S3 web URLs are first rewritten by FileLocationSerializer's shared helpers into their
' custom-scheme form. Deserialize returns whatever location the constructor produced.
Imports System.IO
Imports Sydadex.Common
Imports Sydadex.Sql

Public Class DirectoryLocationSerializer
    Inherits CustomSerializer(Of IDirectoryLocation)
    Implements IDeserializer

    Public Sub New(item As IDirectoryLocation)
        MyBase.New(item)
    End Sub

    Public Sub New(path As GenericPathString)
        MyBase.New(Convert(path))
    End Sub

    Public Sub New(expr As Sql.IExpression)
        MyBase.New(expr.Evaluate(Of IDirectoryLocation))
    End Sub

    Public Sub New(item As DirectoryInfo)
        MyBase.New(New DirectoryInfoLocation(item))
    End Sub

    Public Sub New(localizator As String)
        MyBase.New(localizator.ToDirectoryLocation)
    End Sub

    Public Sub New([uri] As Uri)
        ' The Uri is reduced to its directory form before dispatch, so a URL that names a file
        ' still yields the containing directory.
        MyBase.New(Convert([uri].ToDirectoryUri))
    End Sub

    ''' <summary>
    ''' The order of checks matters: file URIs come first, then the custom schemes, then HTTPS hosts
    ''' recognised by shape. Only after those does any remaining http or https address fall back to
    ''' a plain UriLocation, and every other scheme throws.
    ''' </summary>
    Private Shared Function Convert([uri] As Uri) As IDirectoryLocation

        If [uri] Is Nothing Then Return Nothing

        If [uri].IsFile Then
            ' AbsolutePath keeps percent-escapes, so it is decoded first; for example "%20"
            ' becomes a space that matches the folder name on disk.
            Return New DirectoryInfoLocation([uri].AbsolutePath.UrlDecode)
        ElseIf [uri].CustomProtocol = CustomProtocols.github Then
            Return New GitHubDirectoryLocation([uri].AbsoluteUri)
        ElseIf [uri].CustomProtocol = CustomProtocols.calendas Then
            Return New CalendasDirectoryLocation([uri].AbsoluteUri)
        ElseIf [uri].CustomProtocol = CustomProtocols.s3 Then
            Return New AmazonS3DirectoryLocation(New GenericPathString([uri].AbsoluteUri))
        ElseIf [uri].IsGithubBlob Then
            'Opción tramposa para obtener la ruta de un archivo sin necesidad de redefinir 
            'la clase y agregarle un método específico. Justifica completamente la
            'construcción de clases serializadoras, para obtener otras miles de
            'ventajas además.
            Return New GitHubDirectoryLocation(FileLocationSerializer.RewriteGithubBlobUrl([uri]).ToUri.ToDirectoryUri.AbsoluteUri)
        ElseIf [uri].IsHttpsCalendasContent Then
            Return New CalendasDirectoryLocation([uri].AbsoluteUri)
        ElseIf [uri].IsAmazonS3Location Then
            Return New AmazonS3DirectoryLocation(New GenericPathString(FileLocationSerializer.RewriteAmazonS3Url([uri]).ToUri.ToDirectoryUri.AbsoluteUri))
        ElseIf ([uri].IsHttps Or [uri].IsHttp) Then
            Return New UriLocation([uri].AbsoluteUri)
        Else
            Throw New NotImplementedException
        End If

    End Function

#Region "Extensiones Falsas"
    ''' <summary>
    ''' A path with no protocol is treated as local. Any protocol other than github or s3, including
    ''' calendas, yields Nothing, so the serializer then holds no item.
    ''' </summary>
    Private Shared Function Convert(path As GenericPathString) As IDirectoryLocation
        Select Case path.Protocol
            Case Nothing
                Return New DirectoryInfoLocation(path)
            Case CustomProtocols.github.ToString
                Return New GitHubDirectoryLocation(path)
            Case CustomProtocols.s3.ToString
                Return New AmazonS3DirectoryLocation(path)
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

#Region "Transformaciones"
    Public Overrides Function Serialize() As String
        Throw New NotImplementedException
    End Function

    Public Function Deserialize() As Object Implements IDeserializer.Deserialize
        Return Me.Item
    End Function

#End Region

End Class

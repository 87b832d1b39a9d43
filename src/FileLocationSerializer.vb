Imports System.IO
Imports Sydadex.Common
Imports Sydadex.Sql

Public Class FileLocationSerializer
    Inherits CustomSerializer(Of FileLocation)
    Implements IDeserializer

    Implements IFileSystemSerializer

    Public Sub New(path As GenericPathString)
        MyBase.New(Convert(path))
    End Sub

    ''' <summary>
    ''' No location is built here; only the expression's constant text is kept in FullName, and a
    ''' null expression leaves FullName empty of value.
    ''' </summary>
    Public Sub New(expr As Sql.IExpression)
        MyBase.New(Nothing)

        FullName = FullName

        If Not (expr Is Nothing OrElse expr.IsNull) Then
            FullName = expr.ConstantValue?.ToString
        End If
    End Sub

    Public Sub New([file] As FileInfo)
        MyBase.New(New FileInfoLocation([file]))
    End Sub

    Public Sub New(uri As Uri)
        MyBase.New(Convert(uri))
    End Sub

    ''' <summary>
    ''' Checks run in order: file scheme, custom protocol, GitHub blob page, Calendas HTTPS content,
    ''' then the S3 host styles. Any other URI becomes a generic URI location.
    ''' </summary>
    Private Shared Function Convert(uri As Uri) As FileLocation
        If uri.IsFileScheme Then
            Return New FileInfoLocation([uri].ToFileInfo)
        ElseIf uri.CustomProtocol IsNot Nothing Then
            Dim protocol As CustomProtocols = uri.CustomProtocol.Value
            Return CType(GetType(FileLocation).ConcreteTypeWithMark(protocol).Create([uri].ToString), FileLocation)
        ElseIf uri.IsGithubBlob Then
            Return CType(GetType(FileLocation).ConcreteTypeWithMark(CustomProtocols.github).Create(RewriteGithubBlobUrl(uri)), FileLocation)
        ElseIf uri.IsHttpsCalendasContent Then
            Return New CalendasFileLocation(uri.ToString)
        ElseIf uri.IsAmazonS3Location Then
            Return CType(GetType(FileLocation).ConcreteTypeWithMark(CustomProtocols.s3).Create(RewriteAmazonS3Url(uri)), FileLocation)
        Else
            'ver: https://www.iana.org/assignments/uri-schemes/uri-schemes.xhtml
            Return [uri].ToUriLocation
        End If
    End Function

    Public Shared Function RewriteGithubBlobUrl([uri] As Uri) As String
        NotExpectedException.Assert([uri].IsGithubBlob, "Problema imprevisto.")

        Dim absoluteTarget = [uri].AbsoluteUri

        Dim segments = [uri].PathSegments.SkipEmpties

        Dim user = [uri].SegmentAt(0).UrlDecode
        Dim repo = [uri].SegmentAt(1).UrlDecode

        'Si el archivo está en el root de la raiz del proyecto, cargamos en segments un segmento
        'adicional, luego tenemos: "github://{user}.{repo}.{branch}/{path}"

        Dim branch As String
        Dim path As String

        ' Exactly two segments means the repository root URL carries no branch, so "master" is
        ' assumed and the path stays empty.
        If segments.Count = 2 Then

            branch = "master"

            Return $"github://{user}.{repo}.{branch}/"
        Else

            branch = [uri].SegmentAt(3).UrlDecode
            path = segments.Skip(4).Join("/").UrlDecode

            Return $"github://{user}.{repo}.{branch}/{path}"
        End If
    End Function

    Public Shared Function RewriteAmazonS3Url(url As Uri) As String
        NotExpectedException.Assert(url.IsAmazonS3Location, "Problema imprevisto.")

        Dim hostSegments = url.Host.Split(".")
        Dim region As String
        Dim bucket As String
        Dim path As String = url.AbsolutePath.TrimSlashes.UrlDecode

        If hostSegments.Count = 5 AndAlso hostSegments(1) = "s3" AndAlso hostSegments(3) = "amazonaws" AndAlso hostSegments(4) = "com" Then
            region = hostSegments.Skip(2).First
            bucket = hostSegments.First
        ElseIf hostSegments.Count = 4 AndAlso hostSegments(0) = "s3" AndAlso hostSegments(2) = "amazonaws" AndAlso hostSegments(3) = "com" Then
            region = hostSegments.Skip(1).First
            bucket = url.AbsolutePath.Split("/").Skip(1).First
            path = path.SplitSlashes.Skip(1).Join("/")
        ElseIf hostSegments.Count = 4 AndAlso hostSegments(1).StartsWith("s3-") AndAlso hostSegments(3) = "com" Then
            bucket = hostSegments.First
            region = hostSegments.ElementAt(1).Split("-").Skip(1).Join("-")
        ElseIf hostSegments.Count = 3 Then
            bucket = url.Host
            region = AmazonRegions.Default.DescriptionAttribute
        Else
            Throw New SydadexException(String.Format(Common.Language.Literals.UrlNotRecognizedAsAwsS3ValidAddressParameterBetweenParentheses, url?.ToString))
        End If

        Return $"s3://{bucket}.{region}/{path}"
    End Function


    ''' <summary>
    ''' Base folder that a relative FullName is resolved against when Item is read.
    ''' </summary>
    Public Property BaseDirectory As GenericPathString Implements IFileSystemSerializer.BaseDirectory


    Private Property FullName As String

#Region "Extensiones falsas"
    Private Shared Function Convert(path As GenericPathString) As FileLocation
        Select Case path.Protocol
            Case Nothing
                Return New FileInfoLocation(path)
            Case CustomProtocols.github.ToString
                Return New GitHubFileLocation(path)
            Case CustomProtocols.s3.ToString
                Return New AmazonS3FileLocation(path)
            Case CustomProtocols.calendas.ToString
                Return New CalendasFileLocation(path)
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

    ''' <summary>
    ''' When no location was set but FullName holds a name, each read builds a new FileInfoLocation
    ''' relative to the current BaseDirectory. Nothing is cached, so later changes to BaseDirectory
    ''' affect later reads.
    ''' </summary>
    Public Overrides Property Item As FileLocation
        Get
            If MyBase.Item Is Nothing And FullName IsNot Nothing Then
                Return New FileInfoLocation(FullName.ToFileInfo(BaseDirectory))
            Else
                Return MyBase.Item
            End If
        End Get
        Set(value As FileLocation)
            MyBase.Item = value
        End Set
    End Property
End Class

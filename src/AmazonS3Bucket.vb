Imports System.Net.Mime.MediaTypeNames
Imports Sydadex.Common
Imports Amazon.S3.Transfer
Imports Amazon.S3
Imports Sydadex.Sql
Imports Amazon.Runtime.CredentialManagement

''' <summary>
''' Representa un Bucket de S3 que puede consultas a travéz de SYDADEX.
''' </summary>
Public Class AmazonS3Bucket
    Implements IAmazonS3Bucket

    Public Sub New()
        Me.Region = AmazonRegions.NorthVirginia.DescriptionAttribute
    End Sub

    Public Sub New(url As Uri)
        Me.Region = AmazonRegions.NorthVirginia.DescriptionAttribute

        NotExpectedException.AssertIsNotNull(url.CustomProtocol.HasValue, "Problema imprevisto.")
        NotExpectedException.Assert(url.CustomProtocol.Value = CustomProtocols.S3, "Problema imprevisto.")

        ' The last dot segment is the region and the rest is the name: host "my.bucket.eu-west-1"
        ' gives name "my.bucket" and region "eu-west-1", while "logs" gives name "logs" with the
        ' default region.
        Dim hostSegments = url.Host.Split(".")
        If hostSegments.Count = 1 Then
            Me.BucketName = hostSegments.First
        Else
            Me.BucketName = hostSegments.AllButLast.Join(".")
            Me.Region = hostSegments.Last
        End If

    End Sub

    Public Sub New(name As String)
        Me.Region = AmazonRegions.NorthVirginia.DescriptionAttribute
        Me.BucketName = name
    End Sub

#Region "Properties"

    Public Property BucketName As String Implements IAmazonS3Bucket.BucketName

    Public Property Region As String Implements IAmazonS3Bucket.Region

    Private ReadOnly Property RegionSubdomain As String
        Get
            ' An empty region gives "s3", and "eu-west-1" gives "s3-eu-west-1".
            Return If(String.IsNullOrEmpty(Region), "s3", $"s3-{Region}")
        End Get
    End Property

    Public ReadOnly Property Uri As Uri
        Get
            If Me.BucketName Is Nothing Then Return Nothing

            ' Dotted names use path-style addressing, with the bucket in the path after the
            ' regional s3 host, because a dotted host would not match the S3 wildcard certificate.
            If Me.BucketName.Contains(".") Then
                Return New Uri($"https://s3.{Me.Region}.amazonaws.com/{Me.BucketName}/")
            Else
                Return New Uri($"https://{Me.BucketName}.{Me.RegionSubdomain}.amazonaws.com/")
            End If
        End Get
    End Property

    Public ReadOnly Property S3Uri As Uri
        Get
            Return If(Me.BucketName Is Nothing, Nothing, New Uri($"s3://{Me.BucketName}.{Me.Region}/"))
        End Get
    End Property

    ''' <summary>
    ''' Same form as S3Uri, but it is built even when BucketName is Nothing.
    ''' </summary>
    Public ReadOnly Property FilesUri As Uri
        Get
            Return New Uri($"s3://{Me.BucketName}.{Me.Region}/")
        End Get
    End Property

#End Region

#Region "Methods"

    Public Function FilePermission(key As String) As AccessType Implements IAmazonS3Bucket.FilePermission
        ' Returns Visible for every key.
        Return AccessType.Visible
    End Function

    Public Function CreateFileLocation(path As String) As FileLocation Implements IAmazonS3Bucket.CreateFileLocation
        Return New AmazonS3FileLocation(Me, path)
    End Function

    Public Function CreateDirectoryLocation(path As String) As IDirectoryLocation Implements IAmazonS3Bucket.CreateDirectoryLocation
        Return New AmazonS3DirectoryLocation(Me, path)
    End Function

#End Region

End Class

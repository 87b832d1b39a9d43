Imports System.IO
Imports Sydadex.Common

''' <summary>
''' An S3 object as a file: made from an s3://bucket.region/key path, or from a bucket and a key
''' stored without a leading slash.
''' </summary>
<MarkAttribute(CustomProtocols.s3)>
Partial Public Class AmazonS3FileLocation

    ''' <summary>
    ''' The Bucket carries the region, and reads and writes go through its S3 client.
    ''' </summary>
    Property Bucket As AmazonS3Bucket
    ''' <summary>
    ''' Key is stored without a leading slash, so it can be joined to prefixes and URIs directly.
    ''' </summary>
    Property Key As String

    ''' <summary>
    ''' A text path is wrapped in GenericPathString so that both constructors parse the same way.
    ''' </summary>
    Public Sub New(path As String)
        Me.New(New GenericPathString(path))
    End Sub

    Public Sub New(path As GenericPathString)
        With AmazonS3Bucket.FromPath(path.Value)
            Initialize(.Bucket, .Key)
        End With
    End Sub

    Private Sub Initialize(bucket As AmazonS3Bucket, path As String)
        Me.Key = path.TrimStartingSlash
        Me.Bucket = bucket
    End Sub

    Public Overrides ReadOnly Property FileName As String
        Get
            Return Key.PathName
        End Get
    End Property

    Public Overrides ReadOnly Property Localizator As String
        Get
            Return $"{Bucket.FilesUri}{Key}"
        End Get
    End Property

    Public Overrides Function ReadAllBytes() As Byte()
        ' Every read fetches the whole object, and ReadStream then holds it in memory as well.
        Return Bucket.S3.GetObjectBytes(Bucket.BucketName, Key)
    End Function

    Public Overrides Function ReadStream() As Stream
        Return New MemoryStream(ReadAllBytes)
    End Function

    ''' <summary>
    ''' WriteBytes goes through WriteStream, so every write ends in one PutObject call.
    ''' </summary>
    Public Overrides Sub WriteBytes(content() As Byte)
        WriteStream(New MemoryStream(content))
    End Sub

    Public Overrides Sub WriteStream(stream As Stream)
        Bucket.S3.PutObject(Bucket.BucketName, Key, stream)
    End Sub

    Public Overrides Sub Delete()
        Bucket.Delete(Key)
    End Sub

    Public Overrides Function Exists() As Boolean
        Return Bucket.FileExists(Key)
    End Function

    Public Overrides Function ParentDirectory() As IDirectoryLocation
        ' The result is Nothing when the key has no directory part, because the bucket's root has
        ' no parent.
        Return Bucket.CreateDirectoryLocationIfNotRoot(Key.PathDirectory)
    End Function

End Class

''' <summary>
''' The objects under a key prefix as a folder; folders are the prefixes up to each "/".
''' </summary>
Partial Public Class AmazonS3DirectoryLocation

    Public Sub New(path As GenericPathString)
        ' FromPath parses the path twice, once for the bucket and once for the key. The base
        ' strips the key's leading slash.
        MyBase.New(AmazonS3Bucket.FromPath(path.Value).Bucket, AmazonS3Bucket.FromPath(path.Value).Key)
    End Sub

    Private ReadOnly Property Prefix As String
        Get
            ' Prefix is the key with its slashes trimmed plus one "/", so "logs/app" gives
            ' "logs/app/". It is empty when nothing remains, which means the bucket's root.
            Return If(Key.TrimSlashes.IsNullOrEmpty, "", Key.TrimSlashes & "/")
        End Get
    End Property

    Public ReadOnly Property DirectoryName As String Implements IDirectoryLocation.DirectoryName
        Get
            Return Key.TrimSlashes.PathName
        End Get
    End Property

    ''' <summary>
    ''' Writes the empty "prefix/" object that stands for a folder, as the S3 console does.
    ''' </summary>
    Public Sub Create() Implements IDirectoryLocation.Create
        ' The root has no folder object, so Create does nothing there.
        If Prefix <> "" Then Bucket.S3.PutObject(Bucket.BucketName, Prefix, New MemoryStream)
    End Sub

    ''' <summary>
    ''' Deletes every object under the prefix.
    ''' </summary>
    Public Sub DeleteAll() Implements IDirectoryLocation.Delete
        ' Every listed key is deleted one at a time, each through Bucket.Delete.
        For Each objectKey In Bucket.S3.ListObjects(Bucket.BucketName, Prefix).Keys
            Bucket.Delete(objectKey)
        Next
    End Sub

    Public Function AnyExists() As Boolean Implements IDirectoryLocation.Exists
        ' The root always counts as existing. Otherwise one key under the prefix is enough, so S3
        ' is asked for a single entry (MaxKeys 1).
        Return Prefix = "" OrElse Bucket.S3.Client.ListObjectsV2Async(New Amazon.S3.Model.ListObjectsV2Request With {
            .BucketName = Bucket.BucketName, .Prefix = Prefix, .MaxKeys = 1}).SyncResult.S3Objects.EmptyIfNull.Any
    End Function

    Public Function Parent() As IDirectoryLocation Implements IDirectoryLocation.ParentDirectory
        ' This method is named Parent to stand apart from ParentDirectory, which it calls.
        Return ParentDirectory()
    End Function

    Public Function CombineFile(filePath As String) As FileLocation Implements IDirectoryLocation.CombineFile
        ' Prefix already ends in "/", so "x/y.txt" under "logs/" gives the key "logs/x/y.txt". At
        ' the root, no slash is added.
        Return New AmazonS3FileLocation(Bucket, Prefix & filePath.TrimSlashes)
    End Function

    Public Function CombineDirectory(directoryPath As String) As IDirectoryLocation Implements IDirectoryLocation.CombineDirectory
        Return New AmazonS3DirectoryLocation(Bucket, Prefix & directoryPath.TrimSlashes)
    End Function

    ''' <summary>
    ''' Only the top level unless mode asks for all; the folder objects themselves are left out.
    ''' </summary>
    Public Function GetFiles(pattern As String, mode As SearchOption) As IEnumerable(Of FileLocation) Implements IDirectoryLocation.GetFiles
        ' Without a delimiter, S3 lists keys at every depth. With "/", only keys directly under
        ' the prefix come back.
        Dim delimiter = If(mode = SearchOption.AllDirectories, Nothing, "/")
        ' Keys ending in "/" are folder objects, like those Create writes, and are left out. The
        ' wildcard pattern is tested against the key's PathName.
        Return Bucket.S3.ListObjects(Bucket.BucketName, Prefix, delimiter).Keys.
            Where(Function(k) Not k.EndsWith("/") AndAlso k.PathName.MatchWildCards(pattern)).
            Select(Function(k) New AmazonS3FileLocation(Bucket, k)).ToList
    End Function

    Public Function GetDirectories() As IEnumerable(Of IDirectoryLocation) Implements IDirectoryLocation.GetDirectories
        ' With the "/" delimiter, the listing's Prefixes are the next-level folders, each ending
        ' in "/".
        Return Bucket.S3.ListObjects(Bucket.BucketName, Prefix, "/").Prefixes.
            Select(Function(p) New AmazonS3DirectoryLocation(Bucket, p)).ToList
    End Function

End Class

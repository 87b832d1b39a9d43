Imports Amazon.S3
Imports Amazon.S3.Model

Public Class S3Client
    Public ReadOnly Property Client As AmazonS3Client

    Friend Sub New(client As AmazonClient)
        ' Takes the credentials and region of the given AmazonClient; Client stays public for S3
        ' calls not wrapped here.
        _Client = New AmazonS3Client(client.Credentials, client.Region)
    End Sub

    ''' <summary>
    ''' Follows ContinuationToken so every bucket ends up in one list.
    ''' </summary>
    Function ListBuckets() As List(Of S3Bucket)
        Dim ret As New List(Of S3Bucket)
        Dim token As String = Nothing
        Do
            Dim resp = Client.ListBucketsAsync(New ListBucketsRequest With {.ContinuationToken = token}).SyncResult
            ret.AddRange(resp.Buckets.EmptyIfNull)
            ' A first request with Nothing asks for the first page; the loop ends once the answer
            ' has no ContinuationToken.
            token = resp.ContinuationToken
        Loop While token IsNot Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Copies one key to another within the same bucket.
    ''' </summary>
    Sub CopyObject(bucketName As String, sourceKey As String, targetKey As String)
        ' Source and target bucket are the same; Wait rethrows a failure wrapped in
        ' AggregateException.
        Client.CopyObjectAsync(bucketName, sourceKey, bucketName, targetKey).Wait()
    End Sub

    Sub PutObject(bucketName As String, key As String, file As IO.FileInfo)
        Client.PutObjectAsync(New PutObjectRequest With {.BucketName = bucketName, .Key = key, .FilePath = file.FullName}).Wait()
    End Sub

    ''' <summary>
    ''' AutoCloseStream False leaves the stream open, so the caller still owns and disposes it.
    ''' </summary>
    Sub PutObject(bucketName As String, key As String, stream As IO.Stream)
        Client.PutObjectAsync(New PutObjectRequest With {.BucketName = bucketName, .Key = key, .InputStream = stream, .AutoCloseStream = False}).Wait()
    End Sub

    Function GetObjectBytes(bucketName As String, key As String) As Byte()
        ' The whole object is copied into memory; the response and the memory stream are both
        ' disposed once the array is built.
        Using resp = Client.GetObjectAsync(bucketName, key).SyncResult, ms As New IO.MemoryStream
            resp.ResponseStream.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function

    Sub DeleteObject(bucketName As String, key As String)
        Client.DeleteObjectAsync(bucketName, key).Wait()
    End Sub

    ''' <summary>
    ''' The keys and, when a delimiter is given, the common prefixes under a prefix, across all pages.
    ''' </summary>
    Function ListObjects(bucketName As String, prefix As String, Optional delimiter As String = Nothing) As (Keys As List(Of String), Prefixes As List(Of String))
        ' With a delimiter, keys that hold it again past the prefix are folded into Prefixes; for
        ' example prefix a/ and delimiter / over a/x and a/b/y give Keys a/x and Prefixes a/b/.
        Dim ret = (Keys:=New List(Of String), Prefixes:=New List(Of String))
        Dim request As New ListObjectsV2Request With {.BucketName = bucketName, .Prefix = prefix, .Delimiter = delimiter}
        Do
            Dim resp = Client.ListObjectsV2Async(request).SyncResult
            ret.Keys.AddRange(resp.S3Objects.EmptyIfNull.Select(Function(o) o.Key))
            ret.Prefixes.AddRange(resp.CommonPrefixes.EmptyIfNull)
            ' NextContinuationToken is Nothing on the last page, which ends the loop.
            request.ContinuationToken = resp.NextContinuationToken
        Loop While request.ContinuationToken IsNot Nothing
        Return ret
    End Function
End Class

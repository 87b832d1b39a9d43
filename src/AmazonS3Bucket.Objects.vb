''' <summary>
''' The bucket's objects, reached through a client in the bucket's region.
''' </summary>
Partial Public Class AmazonS3Bucket

    Friend ReadOnly Property S3 As S3Client
        Get
            Return New AmazonClient(region:=Region).S3
        End Get
    End Property

    Public Sub Delete(key As String)
        S3.DeleteObject(BucketName, key)
    End Sub

    Public Function FileExists(key As String) As Boolean
        Try
            S3.Client.GetObjectMetadataAsync(BucketName, key).GetAwaiter.GetResult()
            Return True
        Catch ex As Amazon.S3.AmazonS3Exception When ex.StatusCode = Net.HttpStatusCode.NotFound
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing at the bucket's root, which has no parent.
    ''' </summary>
    Public Function CreateDirectoryLocationIfNotRoot(path As String) As IDirectoryLocation
        Return If(String.IsNullOrEmpty(path?.Trim("/"c)), Nothing, CreateDirectoryLocation(path))
    End Function

    ''' <summary>
    ''' Bucket and key of an s3://bucket.region/key path.
    ''' </summary>
    Friend Shared Function FromPath(path As String) As (Bucket As AmazonS3Bucket, Key As String)
        Dim uri As New Uri(path)
        Return (New AmazonS3Bucket(uri), uri.AbsolutePath.UrlDecode)
    End Function

End Class

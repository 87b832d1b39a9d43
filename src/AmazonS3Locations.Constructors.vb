' Constructors for the S3 directory and file locations: the directory location passes the bucket
' and path to its base class, while the file location hands them to Initialize.
Partial Public Class AmazonS3DirectoryLocation : Inherits AmazonS3LocationBase : Implements IDirectoryLocation
    Public Sub New()
    End Sub
    Public Sub New(ByVal bucket As AmazonS3Bucket, ByVal path As String)
        MyBase.New(bucket, path)
    End Sub

End Class

Partial Public Class AmazonS3FileLocation : Inherits FileLocation : Implements IFileLocation
    Public Sub New()
    End Sub
    Public Sub New(ByVal bucket As AmazonS3Bucket, ByVal path As String)
        Initialize(bucket, path)
    End Sub


End Class

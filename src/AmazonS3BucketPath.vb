' Pairs an S3 bucket with a path inside it; the constructors set only the bucket, so Path stays
' unset until it is assigned.
Imports Sydadex.Common
Imports Sydadex.Sql

<SDL("AMAZON BUCKET PATH")>
Public Class AmazonS3BucketPath
    Property Bucket As AmazonS3Bucket
    Property Path As PathString
    Public Sub New()
    End Sub
    Public Sub New(ByVal bucketName As String)
        Bucket = New AmazonS3Bucket(bucketName)
    End Sub
    Public Sub New(ByVal b As AmazonS3Bucket)
        Bucket = b
    End Sub

End Class

' Copies an object within one S3 bucket from SourcePath to TargetPath, then logs the target.
Imports Sydadex.Common

Public Class CopyFileFromS3ToS3Action
    Inherits EngineAction

    Property Bucket As AmazonS3Bucket
    Property SourcePath As String
    Property TargetPath As String

    Public Overrides Sub Invoke(engine As Common.EngineContext)
        Dim client As New AmazonClient()

        ' Source and target share Bucket.BucketName.
        client.S3.CopyObject(Bucket.BucketName, SourcePath, TargetPath)
        Logger.WriteLine(ToString)
    End Sub

    Public Overrides Function ToString() As String
        Return $"Copy to S3 ({TargetPath})"
    End Function
End Class

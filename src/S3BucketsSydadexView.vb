' Lists the account's S3 buckets through ListBuckets; PropertyNames tells the base class to use
' each bucket's BucketName and CreationDate.
Imports Amazon.S3.Model
Imports Sydadex.Sql

<NameAttribute("Aws$S3Buckets")>
Public Class S3BucketsSydadexView
    Inherits AwsSydadexView(Of S3Bucket)

    Public Overrides Sub FillRows(ByVal context As ISharedContext)
        AddRows(Client.S3.ListBuckets())
    End Sub

    Public Overrides ReadOnly Property PropertyNames As IEnumerable(Of String)
        Get
            Return {"BucketName", "CreationDate"}
        End Get
    End Property
End Class

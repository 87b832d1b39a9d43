' Base for locations stored in an S3 bucket, identified by the bucket plus a key; existence
' checks, deletion and parent lookup are all handed to the bucket with that key.
Imports Sydadex.Common
Imports Sydadex.Sql

Public MustInherit Class AmazonS3LocationBase
    Implements ILocation

#Region "Reemplazable cuando se copie a otro Drive"
    Property Bucket As AmazonS3Bucket
    Property Key As String

    <NoSerialize>
    Public ReadOnly Property Name As String Implements ILocation.Name
        Get
            Return Key.PathName
        End Get
    End Property

    Public ReadOnly Property Localizator As String Implements ILocation.Localizator
        Get
            Return $"{Bucket.FilesUri}{Key}"
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal bucket As AmazonS3Bucket, ByVal path As String)
        ' The key is stored without a leading slash, so Localizator appends it straight after
        ' FilesUri, and Name and ParentDirectory split this same form.
        Me.Key = path.TrimStartingSlash
        Me.Bucket = bucket
    End Sub

    Public Sub Delete() Implements ILocation.Delete
        Bucket.Delete(Key)
    End Sub

    Public Function Exists() As Boolean Implements ILocation.Exists
        Return Bucket.FileExists(Me.Key)
    End Function

    Public Function ParentDirectory() As IDirectoryLocation Implements ILocation.ParentDirectory
        Return Bucket.CreateDirectoryLocationIfNotRoot(Me.Key.PathDirectory)
    End Function


#End Region

End Class

' Base for locations inside a GitHub drive, addressed by a path relative to the drive. Parent
' lookup, URL building and existence checks go through the drive, while deletion is left to
' subclasses.
Imports Sydadex.Common
Imports Sydadex.Sql

Public MustInherit Class GitHubLocationBase
    Implements ILocation
    Property Path As String
    Property GitHub As GitHubDrive
    Public Sub New()
    End Sub

    Public Sub New(ByVal git As GitHubDrive, ByVal path As String)
        Me.GitHub = git
        ' Path is kept without a leading slash; Name, ParentDirectory and Localizator all work
        ' from this form.
        Me.Path = path.TrimStartingSlash
    End Sub

    Public MustOverride Sub Delete() Implements ILocation.Delete

    Public Function ParentDirectory() As IDirectoryLocation Implements ILocation.ParentDirectory
        Return GitHub.CreateDirectoryLocationIfNotRoot(Me.Path.PathDirectory)
    End Function

    <NoSerialize>
    Protected ReadOnly Property Name As String Implements ILocation.Name
        Get
            Return Me.Path.PathName
        End Get
    End Property

    <NoSerialize>
    Public ReadOnly Property IsRoot As Boolean Implements ILocation.IsRoot
        Get
            ' A null, empty or slash-only path such as "//" counts as the root.
            Return (Path?.TrimEnd("/"c)).IsNullOrEmpty
        End Get
    End Property

    Public ReadOnly Property Localizator As String Implements ILocation.Localizator
        Get
            Return GitHub.FilesUri.CombineUrl(Path).ToString
        End Get
    End Property

    Public Function Exists() As Boolean Implements ILocation.Exists
        Return GitHub.TryExists(Me)
    End Function
End Class

' Stands in for the engine's local file and folder locations.
Imports System.IO

Namespace Sydadex.Common

    Public Class FileInfoLocation : Inherits FileLocation

        Public ReadOnly Property File As FileInfo

        Public Sub New(file As FileInfo)
            Me.File = file
        End Sub

        Public Sub New(path As GenericPathString)
            Me.New(path.Value.ToFileInfo(Nothing))
        End Sub

        Public Overrides ReadOnly Property Localizator As String
            Get
                Return File.FullName
            End Get
        End Property

        Public Overrides ReadOnly Property FileName As String
            Get
                Return File.Name
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return File.Exists AndAlso File.IsReadOnly
            End Get
        End Property

        Public Overrides Sub UpdateReadOnlyState()
            File.Refresh()
        End Sub

        Public Overrides Function ReadStream() As Stream
            Return File.OpenRead
        End Function

        Public Overrides Sub WriteBytes(content() As Byte)
            File.Directory.Create()
            IO.File.WriteAllBytes(File.FullName, content)
            File.Refresh()
        End Sub

        Public Overrides Sub Delete()
            File.Delete()
            File.Refresh()
        End Sub

        Public Overrides Function Exists() As Boolean
            File.Refresh()
            Return File.Exists
        End Function

        Public Overrides Function ParentDirectory() As IDirectoryLocation
            Return New DirectoryInfoLocation(File.Directory)
        End Function

        Public Overrides Function GetAsFileInfo() As FileInfo
            Return File
        End Function

    End Class

    Public Class DirectoryInfoLocation : Implements IDirectoryLocation

        Public ReadOnly Property Directory As DirectoryInfo

        Public Sub New(directory As DirectoryInfo)
            Me.Directory = directory
        End Sub

        Public Sub New(path As String)
            Me.New(IO.Path.TrimEndingDirectorySeparator(path).ToDirectoryInfo)
        End Sub

        Public Sub New(path As GenericPathString)
            Me.New(path.Value)
        End Sub

        Public ReadOnly Property Localizator As String Implements ILocator.Localizator
            Get
                Return Directory.FullName
            End Get
        End Property

        Public ReadOnly Property DirectoryName As String Implements IDirectoryLocation.DirectoryName
            Get
                Return Directory.Name
            End Get
        End Property

        Public Sub Create() Implements IDirectoryLocation.Create
            Directory.Create()
        End Sub

        Public Sub Delete() Implements IDirectoryLocation.Delete
            Directory.Delete(True)
        End Sub

        Public Function Exists() As Boolean Implements IDirectoryLocation.Exists
            Directory.Refresh()
            Return Directory.Exists
        End Function

        Public Function ParentDirectory() As IDirectoryLocation Implements IDirectoryLocation.ParentDirectory
            Return If(Directory.Parent Is Nothing, Nothing, New DirectoryInfoLocation(Directory.Parent))
        End Function

        Public Function CombineFile(filePath As String) As FileLocation Implements IDirectoryLocation.CombineFile
            Return New FileInfoLocation(New FileInfo(Path.Combine(Directory.FullName, filePath)))
        End Function

        Public Function CombineDirectory(directoryPath As String) As IDirectoryLocation Implements IDirectoryLocation.CombineDirectory
            Return New DirectoryInfoLocation(New DirectoryInfo(Path.Combine(Directory.FullName, directoryPath)))
        End Function

        Public Function GetFiles(pattern As String, mode As SearchOption) As IEnumerable(Of FileLocation) Implements IDirectoryLocation.GetFiles
            Return Directory.GetFiles(pattern, mode).Select(Function(f) New FileInfoLocation(f)).ToList
        End Function

        Public Function GetDirectories() As IEnumerable(Of IDirectoryLocation) Implements IDirectoryLocation.GetDirectories
            Return Directory.GetDirectories().Select(Function(d) New DirectoryInfoLocation(d)).ToList
        End Function

        Public Overrides Function ToString() As String
            Return Localizator
        End Function

    End Class

End Namespace

' Stands in for the engine's file location base: members a location type cannot do throw NotSupportedException.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Sydadex.Common

    Public MustInherit Class FileLocation
        Implements IFileLocation

        Protected Function Unsupported(<CallerMemberName> Optional member As String = Nothing) As NotSupportedException
            Return New NotSupportedException($"{Me.GetType.Name}.{member}")
        End Function

        Public Overridable ReadOnly Property Localizator As String Implements ILocator.Localizator
            Get
                Throw Unsupported()
            End Get
        End Property

        Public Overridable ReadOnly Property FileName As String
            Get
                Return Localizator.PathName
            End Get
        End Property

        Public ReadOnly Property Name As String Implements ILocation.Name
            Get
                Return FileName
            End Get
        End Property

        Public Overridable ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable Sub UpdateReadOnlyState()
            Throw Unsupported()
        End Sub

        Public Overridable Function ReadStream() As Stream
            Throw Unsupported()
        End Function

        Public Overridable Function ReadAllBytes() As Byte()
            Using s = ReadStream()
                Return s?.ReadAllBytes
            End Using
        End Function

        Public Overridable Function ReadAllText() As String
            Dim bytes = ReadAllBytes()
            If bytes Is Nothing Then Return Nothing
            Using reader As New StreamReader(New MemoryStream(bytes), True)
                Return reader.ReadToEnd
            End Using
        End Function

        Public Overridable Sub WriteBytes(content As Byte())
            Throw Unsupported()
        End Sub

        Public Overridable Sub WriteText(content As String)
            WriteBytes(Text.Encoding.UTF8.GetBytes(content))
        End Sub

        Public Overridable Sub WriteStream(stream As Stream)
            WriteBytes(stream.ReadAllBytes)
        End Sub

        Public Overridable Sub Delete() Implements ILocation.Delete
            Throw Unsupported()
        End Sub

        Public Overridable Function Exists() As Boolean Implements ILocation.Exists
            Throw Unsupported()
        End Function

        Public Overridable Function ParentDirectory() As IDirectoryLocation Implements ILocation.ParentDirectory
            Throw Unsupported()
        End Function

        Public Overridable Function GetAsFileInfo() As FileInfo
            Dim file = TempDirectory.Combine($"{Guid.NewGuid:N}/{FileName}")
            file.Directory.Create()
            IO.File.WriteAllBytes(file.FullName, ReadAllBytes)
            Return file
        End Function

        Public Overrides Function ToString() As String
            Return Localizator
        End Function

    End Class

End Namespace

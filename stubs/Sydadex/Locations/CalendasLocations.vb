' Stands in for the Calendas locations (the maker's own file service): plain holders of the address they are made from.
Imports System.IO

Namespace Sydadex.Common

    <MarkAttribute(CustomProtocols.calendas)>
    Public Class CalendasFileLocation : Inherits FileLocation

        Public ReadOnly Property Address As String

        Public Sub New(address As String)
            Me.Address = address
        End Sub

        Public Sub New(path As GenericPathString)
            Me.New(path.Value)
        End Sub

        Public Overrides ReadOnly Property Localizator As String
            Get
                Return Address
            End Get
        End Property

    End Class

    Public Class CalendasDirectoryLocation : Implements IDirectoryLocation

        Public ReadOnly Property Address As String

        Public Sub New(address As String)
            Me.Address = address
        End Sub

        Private Function Unsupported() As NotSupportedException
            Return New NotSupportedException($"{NameOf(CalendasDirectoryLocation)}: {Address}")
        End Function

        Public ReadOnly Property Localizator As String Implements ILocator.Localizator
            Get
                Return Address
            End Get
        End Property

        Public ReadOnly Property DirectoryName As String Implements IDirectoryLocation.DirectoryName
            Get
                Return Address.TrimFinalSlash.PathName
            End Get
        End Property

        Public Sub Create() Implements IDirectoryLocation.Create
            Throw Unsupported()
        End Sub

        Public Sub Delete() Implements IDirectoryLocation.Delete
            Throw Unsupported()
        End Sub

        Public Function Exists() As Boolean Implements IDirectoryLocation.Exists
            Throw Unsupported()
        End Function

        Public Function ParentDirectory() As IDirectoryLocation Implements IDirectoryLocation.ParentDirectory
            Throw Unsupported()
        End Function

        Public Function CombineFile(filePath As String) As FileLocation Implements IDirectoryLocation.CombineFile
            Throw Unsupported()
        End Function

        Public Function CombineDirectory(directoryPath As String) As IDirectoryLocation Implements IDirectoryLocation.CombineDirectory
            Throw Unsupported()
        End Function

        Public Function GetFiles(pattern As String, mode As SearchOption) As IEnumerable(Of FileLocation) Implements IDirectoryLocation.GetFiles
            Throw Unsupported()
        End Function

        Public Function GetDirectories() As IEnumerable(Of IDirectoryLocation) Implements IDirectoryLocation.GetDirectories
            Throw Unsupported()
        End Function

    End Class

End Namespace

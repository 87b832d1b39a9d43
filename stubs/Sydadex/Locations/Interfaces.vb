' Stands in for the engine's location contracts and custom URI protocols.
Imports System.IO

Namespace Sydadex.Common

    Public Enum CustomProtocols
        github
        s3
        calendas
    End Enum

    Public Interface ILocator
        ReadOnly Property Localizator As String
    End Interface

    Public Interface ILocation : Inherits ILocator
        ReadOnly Property Name As String
        Function Exists() As Boolean
        Sub Delete()
        Function ParentDirectory() As IDirectoryLocation
    End Interface

    Public Interface IFileLocation : Inherits ILocation
    End Interface

    Public Interface IDirectoryLocation : Inherits ILocator
        ReadOnly Property DirectoryName As String
        Sub Create()
        Sub Delete()
        Function Exists() As Boolean
        Function ParentDirectory() As IDirectoryLocation
        Function CombineFile(filePath As String) As FileLocation
        Function CombineDirectory(directoryPath As String) As IDirectoryLocation
        Function GetFiles(pattern As String, mode As SearchOption) As IEnumerable(Of FileLocation)
        Function GetDirectories() As IEnumerable(Of IDirectoryLocation)
    End Interface

    Public Class PathString
        Public ReadOnly Property Value As String
        Public Sub New(value As String)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    Public Class GenericPathString : Inherits PathString
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
        Public Shared Widening Operator CType(value As String) As GenericPathString
            Return New GenericPathString(value)
        End Operator
        Public ReadOnly Property Protocol As String
            Get
                Dim i = If(Value?.IndexOf("://"), -1)
                Return If(i > 1, Value.Substring(0, i).ToLowerInvariant, Nothing)
            End Get
        End Property
    End Class

End Namespace

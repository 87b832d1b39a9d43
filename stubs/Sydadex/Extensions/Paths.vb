' Stands in for the engine's path, file and folder helpers and its temporary folder.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Namespace Sydadex.Common

    Public Enum FileExtensions
        xlsx
    End Enum

    ''' <summary>The engine's temporary folder: "Sydadex" in the system's temporary folder.</summary>
    Public Class TempDirectory

        Public Shared ReadOnly Property Directory As DirectoryInfo
            Get
                Return IO.Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "Sydadex"))
            End Get
        End Property

        ''' <summary>A file under the temporary folder; '\' in the relative path is a separator too.</summary>
        Public Shared Function Combine(relativePath As String) As FileInfo
            Return New FileInfo(Path.Combine(Directory.FullName, relativePath.Replace("\"c, "/"c)))
        End Function

        Public Shared Function GetTempFile(extension As FileExtensions) As FileInfo
            Return Combine($"{Guid.NewGuid:N}.{extension}")
        End Function

    End Class

    Public Module PathExtensions

        Private ReadOnly Slashes As Char() = {"/"c, "\"c}

        <Extension> Public Function TrimSlashes(path As String) As String
            Return path?.Trim(Slashes)
        End Function

        <Extension> Public Function TrimStartingSlash(path As String) As String
            Return path?.TrimStart(Slashes)
        End Function

        <Extension> Public Function TrimFinalSlash(path As String) As String
            Return path?.TrimEnd(Slashes)
        End Function

        <Extension> Public Function SplitSlashes(path As String) As String()
            Return path.Split(Slashes, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>The last segment of the path: "b.txt" for "a/b.txt", "b" for "a/b/".</summary>
        <Extension> Public Function PathName(path As String) As String
            Return path.TrimFinalSlash.Split(Slashes).Last
        End Function

        ''' <summary>All but the last segment: "a" for "a/b.txt", "" for "b.txt".</summary>
        <Extension> Public Function PathDirectory(path As String) As String
            Dim trimmed = path.TrimFinalSlash
            Return trimmed.Substring(0, Math.Max(0, trimmed.LastIndexOfAny(Slashes)))
        End Function

        <Extension> Public Function ToFileInfo(path As String, baseDirectory As PathString) As FileInfo
            Return New FileInfo(IO.Path.Combine(If(baseDirectory?.Value, Environment.CurrentDirectory), path))
        End Function

        <Extension> Public Function ToFileInfo(uri As Uri) As FileInfo
            Return New FileInfo(uri.LocalPath)
        End Function

        <Extension> Public Function TryToFileInfo(path As String) As FileInfo
            Try
                Return path.ToFileInfo(Nothing)
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        <Extension> Public Function ToDirectoryInfo(path As String, Optional baseDirectory As PathString = Nothing) As DirectoryInfo
            Return New DirectoryInfo(IO.Path.Combine(If(baseDirectory?.Value, Environment.CurrentDirectory), path))
        End Function

        <Extension> Public Function TryToDirectoryInfo(path As String, baseDirectory As PathString) As DirectoryInfo
            Try
                Return path.ToDirectoryInfo(baseDirectory)
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        <Extension> Public Function VerifyExistence(file As FileInfo) As FileInfo
            file.Refresh()
            If Not file.Exists Then Throw New FileNotFoundException(file.FullName, file.FullName)
            Return file
        End Function

        <Extension> Public Function ReadAllBytes(file As FileInfo) As Byte()
            Return IO.File.ReadAllBytes(file.FullName)
        End Function

        <Extension> Public Function ReadAllBytes(stream As Stream) As Byte()
            Using copy As New MemoryStream
                stream.CopyTo(copy)
                Return copy.ToArray
            End Using
        End Function

        <Extension> Public Function CreateDirectoryAndWriteText(file As FileInfo, text As String) As FileInfo
            file.Directory.Create()
            IO.File.WriteAllText(file.FullName, text)
            Return file
        End Function

        <Extension> Public Function Md5Hash(file As FileInfo) As String
            Using stream = file.OpenRead
                Return Convert.ToHexStringLower(MD5.HashData(stream))
            End Using
        End Function

        <Extension> Public Function NameWithoutExtension(file As FileInfo) As String
            Return Path.GetFileNameWithoutExtension(file.Name)
        End Function

        <Extension> Public Function ModificationDate(file As FileInfo) As Date
            Return file.LastWriteTime
        End Function

        <Extension> Public Function RelativePath(directory As DirectoryInfo, file As FileInfo) As String
            Return Path.GetRelativePath(directory.FullName, file.FullName)
        End Function

    End Module

End Namespace

' Lists the files under a directory as a DataTable, one row per file. The directory name first has
' context values substituted into it. Files are matched by Pattern, and subfolders are searched
' only when AllDirectories is set. Each row holds the file's path relative to the base directory,
' its name parts, its size, its depth and its modification date, plus an MD5 column when
' IncludeHash is set. Anything inside a .git folder is left out.
Imports System.IO
Imports Sydadex.Sql
Imports Sydadex.Common

<NameAttribute("Sydadex$DirectoryFiles")>
Public Class DirectoryFilesSydadexView
    Inherits DataTableSydadexView

    Public Property DirectoryName As String
    Public Property Pattern As String = "*.*"
    Public Property AllDirectories As Boolean = False
    Public Property IncludeHash As Boolean = False

    Public Overrides Function Table(context As ISharedContext) As DataTable
        Dim baseDirectory As DirectoryInfo = DirectoryName.Replace(context).ToDirectoryInfo()

        Dim ret = New DataTable
        ret.AddColumn(Of String)("Path")
        ret.AddColumn(Of String)("Name")
        ret.AddColumn(Of String)("NameWithoutExtension")
        ret.AddColumn(Of String)("Extension")
        ret.AddColumn(Of Long)("Length")
        ret.AddColumn(Of Integer)("Level")
        ret.AddColumn(Of Date)("ModificationDate")
        ' The MD5 column exists only when IncludeHash is set, and the row builder below adds the
        ' hash under the same flag so each row is as wide as the table.
        If IncludeHash Then
            ret.AddColumn(Of String)("MD5")
        End If

        Dim search As SearchOption =
         If(AllDirectories, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)

        For Each currentFile In baseDirectory.GetFiles(Pattern, search)
            ' This skips files inside a .git folder and files named .git.
            If Not currentFile.FullName.Contains($"{Path.DirectorySeparatorChar}.git{Path.DirectorySeparatorChar}") AndAlso Not currentFile.Name = ".git" Then
                Dim relativePath = baseDirectory.RelativePath(currentFile)
                ' Depth is the segment count of the relative path minus one: a file directly in
                ' the base directory gives 0, and a path that splits into two segments gives 1.
                Dim level = relativePath.SplitSlashes().Count - 1

                ' Values must follow the column order declared above; numbers and the date are
                ' passed as strings and stored in the typed columns.
                Dim lista As List(Of Object) = New String() {relativePath, currentFile.Name, currentFile.NameWithoutExtension(),
                    currentFile.Extension, CStr(currentFile.Length), CStr(level), CStr(currentFile.ModificationDate())}.ToList(Of Object)()
                If IncludeHash Then
                    lista.Add(currentFile.Md5Hash)
                End If
                ret.Rows.Add(lista.ToArray)
            End If
        Next

        Return ret
    End Function
End Class

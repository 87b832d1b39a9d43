' Returns a DataTable with one row per file in the DirectoryName directory, giving its name,
' length and modification date.
Imports Sydadex.Sql
Imports System.IO

<Name("ReadDirectoryFiles")> Public Class DirectoryFilesCustomTable
    Implements ICustomFunctionTable

    Public Property DirectoryName As String

    Public Function Table() As DataTable Implements ICustomFunctionTable.Table
        Dim Directory = DirectoryName.ToDirectoryInfo

        Dim T As New DataTable

        T.AddColumn(Of String)("Filename")
        T.AddColumn(Of Long)("Length")
        T.AddColumn(Of DateTime)("ModificationDate")

        For Each FI In Directory.GetFiles()
            ' Rows.Add fills values by position, so this order must match the AddColumn calls
            ' above.
            T.Rows.Add(FI.Name, FI.Length, FI.ModificationDate)
        Next

        Return T
    End Function
End Class

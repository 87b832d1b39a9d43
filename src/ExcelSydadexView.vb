' Reads a named table from an Excel file into a DataTable. Context values are substituted into the
' file name first, and the file must exist. Empty or missing FileName or TableName throws before
' any file access.
Imports Sydadex.Sql
Imports Sydadex.Common

<NameAttribute("Sydadex$Excel")>
Public Class ExcelSydadexView
    Inherits DataTableSydadexView

    Public Property FileName As String

    Public Property TableName As String

    Public Overrides Function Table(context As ISharedContext) As DataTable
        If FileName.NullIfEmpty().IsNull() Then Throw New NullReferenceException(NameOf(FileName))
        If TableName.NullIfEmpty().IsNull() Then Throw New NullReferenceException(NameOf(TableName))

        Return FileName.Replace(context).ToFileLocation.GetAsFileInfo.
            VerifyExistence.
            ReadExcelTable(TableName, Nothing)
    End Function
End Class

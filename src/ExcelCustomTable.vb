' Returns the TableName table of the Excel file at FileName as a DataTable.
Imports Sydadex.Common
Imports Sydadex.Sql

<Name("ReadExcel")> Public Class ExcelCustomTable
    Implements ICustomFunctionTable

    Public Property FileName As String
    Public Property TableName As String

    Public Function Table() As DataTable Implements ICustomFunctionTable.Table
        ' An empty name counts as unset and throws here, before the file is opened.
        If FileName.NullIfEmpty.IsNull Then
            Throw New NullReferenceException("FileName")
        ElseIf TableName.NullIfEmpty.IsNull Then
            Throw New NullReferenceException("TableName")
        End If

        Return FileName.ToFileInfo(Nothing).VerifyExistence.ReadExcelTable(TableName, Nothing)
    End Function
End Class

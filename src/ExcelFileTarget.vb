' File target that saves a dataset as an Excel workbook by writing it to a temporary .xlsx file,
' then copying that file's bytes to the target location.
Imports Sydadex.Common
Imports Sydadex.Sql

<SDL("EXCEL TARGET"), Description(GetType(Language.Literals), NameOf(Language.Literals.ExcelWorkbook))>
Public Class ExcelFileTarget : Inherits FileTarget

    Public Overrides Function SaveActionDescription() As String
        Return Language.Literals.GenerateAndSaveExcelWorkbook
    End Function
    Public Overrides Sub SaveDataset(ds As DataSet)
        Dim tmp = TempDirectory.GetTempFile(FileExtensions.xlsx)
        ds.SaveAsExcelWorkbook(tmp)
        Me.Location.WriteBytes(tmp.ReadAllBytes)
    End Sub

End Class

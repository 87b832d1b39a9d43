' Carries a workbook's export metadata (creation and update times, catalog and export source) to
' and from the workbook's custom properties. The workbook constructor reads the same four names
' that WriteInto stores, and the catalog and source are kept as Sydadex-serialized text.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports ClosedXML.Excel

Public Class ExcelDocumentInfo

    ''' <summary>
    ''' Both times start at construction, and only the workbook constructor replaces them.
    ''' </summary>
    Public Property CreationTime As Date = Date.Now
    Public Property UpdateTime As Date = Date.Now

    Public Property Catalog As ICommonCatalog
    Public Property Source As ExportSource

    Public Sub New()

    End Sub

    Public Sub New(wb As IXLWorkbook)
        Me.CreationTime = (wb.CustomProperty("CreationTime")?.GetValue(Of Date)).Value
        Me.UpdateTime = (wb.CustomProperty("UpdateTime")?.GetValue(Of Date)).Value
        Dim strCatalog = wb.CustomProperty("Catalog")?.GetValue(Of String)
        Catalog = If(strCatalog Is Nothing, Nothing, strCatalog.SydadexDeserialize(Of ICommonCatalog)())
        Dim strSource = wb.CustomProperty("Source")?.GetValue(Of String)
        Me.Source = strSource.SydadexDeserialize(Of ExportSource)
    End Sub

    Public Sub WriteInto(wb As IXLWorkbook)
        wb.CustomProperties.AddOrReplace("CreationTime", Me.CreationTime)
        wb.CustomProperties.AddOrReplace("UpdateTime", Me.UpdateTime)
        wb.CustomProperties.AddOrReplace("Catalog", Me.Catalog?.SydadexSerialize)
        wb.CustomProperties.AddOrReplace("Source", Me.Source?.SydadexSerialize)
    End Sub

End Class

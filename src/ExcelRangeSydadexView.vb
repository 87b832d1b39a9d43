' Reads a rectangular cell range from an Excel worksheet, through ClosedXML, into a DataTable.
' Column names come from the semicolon-separated ColumnNames, or from the range's first row when
' ColumnNames is Nothing. Every row also gets columns recording the file, sheet, range, row code
' and row number it came from. The row constructor creates per-row instances that share the
' original's workbook cache through GetDictionary, so each file is opened once across them. When
' Table fails, every cached workbook is disposed.
Imports ClosedXML.Excel
Imports Sydadex.Sql
Imports Sydadex.Common
Imports System.IO

<NameAttribute("Sydadex$ExcelRange")>
Public Class ExcelRangeSydadexView
    Inherits DataTableWithDataPropertySydadexView

    Public Property Location As String
    Public Property WorksheetName As String
    Public Property Range As String
    Public Property ColumnNames As String
    Public Property RowCode As String

    Private Const RowNumberName As String = "RowNumber"
    ''' <summary>
    ''' Set only by the row constructor; when present, GetDictionary returns the original's cache
    ''' instead of this instance's own.
    ''' </summary>
    Private ReadOnly OriginalFunction As ExcelRangeSydadexView
    ''' <summary>
    ''' Open workbooks keyed by full file path.
    ''' </summary>
    Private DicWorkbooks As StringDictionary(Of XLWorkbook) = New StringDictionary(Of XLWorkbook)

    Public Sub New()
        ' Nothing to do
    End Sub

    ''' <summary>
    ''' Each setting is taken from the row's column of the same name if that column exists,
    ''' otherwise from the original instance.
    ''' </summary>
    Public Sub New(ByVal original As ExcelRangeSydadexView, ByVal row As DataRow)
        OriginalFunction = original
        Location = row.GetValueIfExistsColumn("Location", original.Location)
        WorksheetName = row.GetValueIfExistsColumn("WorksheetName", original.WorksheetName)
        Range = row.GetValueIfExistsColumn("Range", original.Range)
        ColumnNames = row.GetValueIfExistsColumn("ColumnNames", original.ColumnNames)
        RowCode = row.GetValueIfExistsColumn("RowCode", original.RowCode)
    End Sub

    Public Overrides Function Table(ByVal context As ISharedContext) As DataTable
        Try
            ' On failure the cached workbooks are disposed and the cache cleared before
            ' rethrowing, so a later call reopens the files; on success they stay open in the
            ' cache.
            Return MyBase.Table(context)
        Catch e As Exception
            ' Free resources
            For Each item In GetDictionary.Values
                item.Dispose()
            Next
            GetDictionary.Clear()
            Throw
        End Try
    End Function

    Public Overrides Function IndividualTable(ByVal context As ISharedContext) As DataTable
        If Location.NullIfEmpty Is Nothing Then Throw New NullReferenceException("Location")

        Return GetOwnTable(context)
    End Function

    Public Function GetOwnTable(ByVal context As ISharedContext) As DataTable
        Dim currentColumnNames = Me.ColumnNames

        Dim resultTable As DataTable
        ' Substitutes context values into Location, resolves it to a file and throws if the file
        ' does not exist.
        Dim excelFile As FileInfo = Location.Replace(context).ToFileLocation.GetAsFileInfo
        excelFile.VerifyExistence()

        ' Con ClosedXML
        Dim worksheet As IXLWorksheet = GetOpenExcel(excelFile).Worksheet(WorksheetName)
        If worksheet Is Nothing Then
            Throw New SydadexException(String.Format(Language.Literals.SheetNotFoundColonParameter, WorksheetName))
        End If
        Dim cellRange As IXLRange = worksheet.Range(Me.Range)

        resultTable = EmptyTable(cellRange)
        ' Without ColumnNames, row 1 of the range is the header, so data starts at row 2; with
        ' ColumnNames, row 1 is already data.
        Dim rowFrom As Integer = If(currentColumnNames Is Nothing, 2, 1)
        For ixRow As Integer = rowFrom To cellRange.Rows.Count
            Dim newRow As DataRow = resultTable.NewRow()
            ' Rows where every cell value is Nothing are skipped, so RowNumber can have gaps: if
            ' range rows 2 and 4 have values and row 3 is empty, the numbers are 2 and 4.
            Dim thereIsSomeValue As Boolean = False
            For ixCol As Integer = 1 To cellRange.Columns.Count
                Dim cell = cellRange.Cell(ixRow, ixCol)
                Dim value As Object = cell.CellValue
                If value IsNot Nothing Then
                    thereIsSomeValue = True
                    ' Cell indexes are 1-based while DataRow columns are 0-based, hence ixCol - 1.
                    newRow(ixCol - 1) = value
                End If
            Next

            If thereIsSomeValue Then
                newRow("Location") = Me.Location
                newRow("WorksheetName") = Me.WorksheetName
                newRow("Range") = Me.Range
                newRow("RowCode") = Me.RowCode
                ' RowNumber is the row's position within the range, not the sheet row: for a range
                ' starting at sheet row 5 with a header, ixRow 2 is sheet row 6.
                newRow(RowNumberName) = ixRow
                resultTable.Rows.Add(newRow)
            End If
        Next

        Return resultTable
    End Function

    Private Function EmptyTable(ByVal cellRange As IXLRange) As DataTable
        Dim newTable = New DataTable

        Dim cols As New List(Of String)
        If ColumnNames IsNot Nothing Then
            cols.AddRange(ColumnNames.Split(";"))
            ' The name count must match the range width, so "A;B" against a three-column range
            ' throws.
            If cols.Count <> cellRange.ColumnCount Then Throw New SydadexException(String.Format(Language.Literals.IncorrectNumberOfColumnsParameterWereExpected, cellRange.ColumnCount))
        Else
            ' Header names are the text of the range's first-row cell in each column.
            cols.AddRange(cellRange.ColumnCount().Range(1).Select(Function(column As Integer)
                                                                      Return cellRange.Cell(1, column).Value.ToString
                                                                  End Function))
        End If
        ' Data columns are typed Object so each cell value keeps its own type.
        cols.ForEach(Function(name) newTable.AddColumn(Of Object)(name))

        ' Para saber a qué libro, hoja y rango pertenece
        newTable.AddColumn(Of String)("Location")
        newTable.AddColumn(Of String)("WorksheetName")
        newTable.AddColumn(Of String)("Range")
        newTable.AddColumn(Of Integer)(RowNumberName)
        newTable.AddColumn(Of String)("RowCode")
        Return newTable
    End Function

    Public Function GetOpenExcel(ByVal file As FileInfo) As XLWorkbook
        ' Hay que utilizar siempre la misma conexión para que no intente escribir un archivo que ya esté abierto
        Dim key = file.FullName
        Dim dic As StringDictionary(Of XLWorkbook) = Me.GetDictionary
        ' The workbook is opened only on first request for a path; later requests reuse the cached
        ' instance.
        If Not dic.ContainsKey(key) Then
            Dim connection = New XLWorkbook(key)
            dic.Add(key, connection)
        End If
        Return dic(key)
    End Function

    Public Function GetDictionary() As StringDictionary(Of XLWorkbook)
        ' Returns the original's dictionary when this is a per-row instance, otherwise this
        ' instance's own.
        Return ExtensionesDeObject_Sql.IfIsNull(OriginalFunction?.DicWorkbooks, DicWorkbooks)
    End Function
End Class

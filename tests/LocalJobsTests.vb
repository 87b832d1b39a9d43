Imports System.IO
Imports ClosedXML.Excel
Imports Sydadex.Common
Imports Sydadex.Sql

Public Class LocalJobsTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own temp folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("local").FullName
    Private ReadOnly Log As New StringWriter

    Private Function Run(name As String, ParamArray settings As String()) As DataTable
        Return Example.Program.Run(Example.Program.Create(name, settings), New EngineContext(Log))
    End Function

    Private Function Write(name As String, text As String) As String
        Dim file = Path.Combine(Folder, name)
        ' Creates parent folders so nested names such as sub/c.txt and .git/HEAD can be written.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    Private Shared Function Rows(table As DataTable, ParamArray columns As String()) As String
        ' Rows are joined with "|" and columns within a row with spaces.
        Return String.Join("|", table.DataRows.Select(Function(r) String.Join(" ", columns.Select(Function(c) r(c)))))
    End Function

    ''' <summary>Sheet S: B2:C5 with a header row, an empty row 4 of the range; table T in E1:F3.</summary>
    Private Function Book() As String
        Dim file = Path.Combine(Folder, "b.xlsx")
        Using wb As New XLWorkbook
            Dim ws = wb.AddWorksheet("S")
            ' B4 stays empty, so row 3 of range B2:C5 is blank.
            ws.Cell("B2").Value = "Name" : ws.Cell("C2").Value = "Qty" : ws.Cell("B3").Value = "x" : ws.Cell("C3").Value = 1 : ws.Cell("B5").Value = "y" : ws.Cell("C5").Value = 2
            ' The table header comes from the anonymous type's property names K and V.
            ws.Cell("E1").InsertTable({New With {.K = "a", .V = 1}, New With {.K = "b", .V = 2}}, "T")
            wb.SaveAs(file)
        End Using
        Return file
    End Function

    <Theory>
    <InlineData("*", True, True, "a.txt 0 5d41402abc4b2a76b9719d911017c592|b.csv 0 c4ca4238a0b923820dcc509a6f75849b|sub/c.txt 1 9dd4e461268c8034f5c8564e155c67a6")>
    <InlineData("*.txt", False, False, "a.txt 0")>
    Public Sub DirectoryFilesFollowPatternLevelsAndHashAndSkipGit(pattern As String, all As Boolean, hash As Boolean, expected As String)
        ' A .git folder and a sub/.git file are written so the listing can be checked to skip
        ' both.
        Write("a.txt", "hello") : Write("b.csv", "1") : Write("sub/c.txt", "x") : Write(".git/HEAD", "ref") : Write("sub/.git", "gitdir")
        Dim table = Run("Sydadex$DirectoryFiles", $"DirectoryName={Folder}", $"Pattern={pattern}", $"AllDirectories={all}", $"IncludeHash={hash}")
        ' Lines are sorted before comparing because directory enumeration order is not fixed.
        Assert.Equal(expected, String.Join("|", Rows(table, If(hash, {"Path", "Level", "MD5"}, {"Path", "Level"})).Split("|"c).Order))
        Assert.Equal(hash, table.Columns.Contains("MD5"))
        ' ReadDirectoryFiles lists only the top folder, with byte lengths: "hello" is 5 and "1" is
        ' 1.
        Assert.Equal("a.txt 5|b.csv 1", String.Join("|", Rows(Run("ReadDirectoryFiles", $"DirectoryName={Folder}"), "Filename", "Length").Split("|"c).Order))
    End Sub

    <Theory>
    <InlineData("Sydadex$Excel")>
    <InlineData("ReadExcel")>
    Public Sub ExcelReadsTheNamedTable(name As String)
        Dim table = Run(name, $"FileName={Book()}", "TableName=T")
        Assert.Equal("a 1|b 2", Rows(table, "K", "V"))
    End Sub

    <Theory>
    <InlineData("Sydadex$Excel", "FileName=|TableName=T", "FileName")>
    <InlineData("Sydadex$Excel", "FileName=b.xlsx|TableName=", "TableName")>
    <InlineData("ReadExcel", "FileName=|TableName=T", "FileName")>
    <InlineData("ReadExcel", "FileName=b.xlsx|TableName=", "TableName")>
    <InlineData("Sydadex$Html", "Location=", "Location")>
    Public Sub EmptyRequiredNamesAreRejected(name As String, settings As String, expected As String)
        ' An empty required setting raises NullReferenceException, with the setting's name as the
        ' message.
        Dim e = Assert.Throws(Of NullReferenceException)(Function() Run(name, settings.Split("|"c)))
        Assert.Equal(expected, e.Message)
    End Sub

    <Theory>
    <InlineData(Nothing, "Name Qty Location WorksheetName Range RowNumber RowCode", "x 1 2 rc|y 2 4 rc")>
    <InlineData("n;q", "n q Location WorksheetName Range RowNumber RowCode", "Name Qty 1 rc|x 1 2 rc|y 2 4 rc")>
    Public Sub ExcelRangeReadsRowsWithTagsSkippingEmptyOnes(names As String, columns As String, expected As String)
        Dim settings = {$"Location={Book()}", "WorksheetName=S", "Range=B2:C5", "RowCode=rc"}.ToList
        If names IsNot Nothing Then settings.Add($"ColumnNames={names}")
        Dim table = Run("Sydadex$ExcelRange", settings.ToArray)
        ' Without ColumnNames, the first range row supplies headers. With ColumnNames, that row
        ' becomes data.
        Assert.Equal(columns, String.Join(" ", table.DataColumns.Select(Function(c) c.ColumnName)))
        Dim cols = columns.Split(" "c)
        ' RowNumber counts within the range from 1. B3 is 2 and B5 is 4, and the blank row 3 is
        ' skipped without renumbering.
        Assert.Equal(expected, Rows(table, cols(0), cols(1), "RowNumber", "RowCode"))
        Assert.Equal("S B2:C5", Rows(table, "WorksheetName", "Range").Split("|"c).Distinct.Single)
    End Sub

    <Theory>
    <InlineData("WorksheetName=Nope", "Nope")>
    <InlineData("ColumnNames=a;b;c", "2 were expected")>
    Public Sub ExcelRangeRejectsMissingSheetAndWrongColumnCount(setting As String, expected As String)
        ' Three names for a two-column range fail the count check.
        Dim e = Assert.ThrowsAny(Of Exception)(Function() Run("Sydadex$ExcelRange", $"Location={Book()}", "WorksheetName=S", "Range=B2:C5", setting))
        Assert.Contains(expected, e.Message)
    End Sub

    <Fact> Public Sub ExcelRangeDataRowsShareOneOpenWorkbook()
        Dim view = DirectCast(Example.Program.Create("Sydadex$ExcelRange", {$"Location={Book()}", "WorksheetName=S", "Range=B2:C5"}), ExcelRangeSydadexView)
        Dim data As New DataTable : data.Columns.Add("RowCode") : data.Columns.Add("Range")
        ' r1's DBNull Range falls back to the view's B2:C5. r2's B2:C3 holds only the header and
        ' x.
        data.Rows.Add("r1", DBNull.Value) : data.Rows.Add("r2", "B2:C3")
        view.Data = New DataTableQueryStatement(data)
        Assert.Equal("x r1 B2:C5|y r1 B2:C5|x r2 B2:C3", Rows(Example.Program.Run(view, New EngineContext(Log)), "Name", "RowCode", "Range"))
        ' A single dictionary entry shows both data rows read the same opened workbook.
        Assert.Single(view.GetDictionary)
    End Sub

    <Fact> Public Sub HtmlLocalFileGivesRowsOfPathAndColumnsWithRowCode()
        Dim file = Write("p.html", "<html><body><ul><li><a href='x.htm'>X</a><span>1</span></li><li><a href='y.htm'>Y</a><span>2</span></li></ul></body></html>")
        ' Path selects each li, and the columns are named after their last step, "@href" and
        ' "span".
        Dim table = Run("Sydadex$Html", $"Location={file}", "Path=$.html.body.ul.li[*]", "Columns=a.@href; span", "RowCode=rc")
        Assert.Equal("x.htm 1 rc|y.htm 2 rc", Rows(table, "@href", "span", "RowCode"))
    End Sub

    <Fact> Public Sub HtmlHttpPageWithQueryStringGivesOneCell()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Binding to port 0 yields a free port. It is released so HttpListener can take it.
        probe.Start() : Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port : probe.Stop()
        Using http As New Net.HttpListener
            http.Prefixes.Add($"http://127.0.0.1:{port}/")
            http.Start()
            ' Serves exactly one request and echoes its query string.
            Task.Run(Sub()
                         Dim c = http.GetContext()
                         c.Response.OutputStream.Write(Text.Encoding.UTF8.GetBytes($"<html><body><p>{c.Request.Url.Query}</p></body></html>"))
                         c.Response.Close()
                     End Sub)
            Dim table = Run("Sydadex$Html", $"Location=http://127.0.0.1:{port}/p?a=1", "QueryString=b=2")
            Assert.Equal("json", table.Columns.Cast(Of DataColumn).Single.ColumnName)
            ' QueryString is appended to the existing query with "&". The page's text escapes it
            ' as &amp;.
            Assert.Contains("<p>?a=1&amp;b=2</p>", CStr(table.Rows.Cast(Of DataRow).Single()(0)))
            Assert.Contains($"Reading http://127.0.0.1:{port}/p?a=1&b=2", Log.ToString)
        End Using
    End Sub

    <Fact> Public Sub ExcelDisplayLinksTheWorkbookAndExcelTargetSavesIt()
        Dim table As New DataTable("Sales") : table.Columns.Add("K") : table.Columns.Add("V", GetType(Integer))
        table.Rows.Add("a", 1) : table.Rows.Add("b", 2)
        Dim display = DirectCast(Example.Program.Create("EXCEL DISPLAY", {"Name=report.v2.xlsx"}), HtmlDisplay)
        display.DataTable = table
        Dim html = display.GetContent
        Dim link = html.Element("a")
        Assert.Equal("report.xlsx", link.Attribute("download").Value)
        Assert.Contains("2 rows and 2 columns:", html.Element("pre").Value)
        ' The href is a data URI, and the part after the comma is the base64 workbook.
        Using wb As New XLWorkbook(New MemoryStream(Convert.FromBase64String(link.Attribute("href").Value.Split(","c)(1))))
            ' DataRange leaves out the header, so cell (2,1) is the second data row.
            Assert.Equal("b", wb.Table("Sales").DataRange.Cell(2, 1).GetString)
        End Using
        Dim file = Path.Combine(Folder, "out", "t.xlsx")
        Dim target = DirectCast(Example.Program.Create("EXCEL TARGET", {$"Location={file}"}), FileTarget)
        Dim ds As New DataSet : ds.Tables.Add(table)
        ' The "out" folder does not exist yet, and the DataTable's name becomes the Excel table
        ' name that ReadExcel reads.
        target.SaveDataset(ds)
        Assert.Equal("a 1|b 2", Rows(Run("ReadExcel", $"FileName={file}", "TableName=Sales"), "K", "V"))
    End Sub
End Class

' Stands in for the engine's Excel helpers, through ClosedXML.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports ClosedXML.Excel

Namespace Sydadex.Common

    Public Module ExcelExtensions

        ''' <summary>The named table of the workbook (of its worksheet when one is named) with its header names as columns.</summary>
        <Extension> Public Function ReadExcelTable(file As FileInfo, tableName As String, worksheetName As String) As DataTable
            Using workbook As New XLWorkbook(file.FullName)
                Dim table = If(worksheetName Is Nothing, workbook.Table(tableName), workbook.Worksheet(worksheetName).Table(tableName))
                Dim result As New DataTable(tableName)
                For Each field In table.Fields
                    result.Columns.Add(field.Name, GetType(Object))
                Next
                For Each row In table.DataRange.Rows
                    result.Rows.Add(row.Cells.Select(Function(c) If(c.CellValue, DBNull.Value)).ToArray)
                Next
                Return result
            End Using
        End Function

        <Extension> Public Function CellValue(cell As IXLCell) As Object
            Dim value = cell.Value
            Select Case value.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return value.GetBoolean
                Case XLDataType.Number : Return value.GetNumber
                Case XLDataType.Text : Return value.GetText
                Case XLDataType.DateTime : Return value.GetDateTime
                Case XLDataType.TimeSpan : Return value.GetTimeSpan
                Case Else : Return value.ToString
            End Select
        End Function

        ''' <summary>Adds a worksheet holding the table as an Excel table, both named by the table (else "Sheet" and its number; '_' for what a table name cannot hold).</summary>
        <Extension> Public Sub PasteData(workbook As XLWorkbook, table As DataTable)
            Dim name = If(table.TableName.NullIfEmpty, $"Sheet{workbook.Worksheets.Count + 1}")
            workbook.Worksheets.Add(table, name, Text.RegularExpressions.Regex.Replace(name, "\W", "_"))
        End Sub

        <Extension> Public Function ToBase64(workbook As XLWorkbook) As String
            Using stream As New MemoryStream
                workbook.SaveAs(stream)
                Return Convert.ToBase64String(stream.ToArray)
            End Using
        End Function

        <Extension> Public Sub SaveAsExcelWorkbook(data As DataSet, file As FileInfo)
            Using workbook As New XLWorkbook
                For Each table As DataTable In data.Tables
                    workbook.PasteData(table)
                Next
                file.Directory.Create()
                workbook.SaveAs(file.FullName)
            End Using
        End Sub

    End Module

End Namespace

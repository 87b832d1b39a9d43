' Stands in for the engine's DataTable helpers.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Sydadex.Common

    Public Module DataTableExtensions

        ''' <summary>The value as T: Nothing for Nothing or DBNull, converted when it is of another type.</summary>
        Friend Function ConvertTo(Of T)(value As Object) As T
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
            If TypeOf value Is T Then Return DirectCast(value, T)
            Return CType(Convert.ChangeType(value, If(Nullable.GetUnderlyingType(GetType(T)), GetType(T)), CultureInfo.InvariantCulture), T)
        End Function

        <Extension> Public Function AddColumn(Of T)(table As DataTable, name As String) As DataColumn
            Return table.Columns.Add(name, If(Nullable.GetUnderlyingType(GetType(T)), GetType(T)))
        End Function

        <Extension> Public Function DataRows(table As DataTable) As IList(Of DataRow)
            Return table.Rows.Cast(Of DataRow).ToList
        End Function

        <Extension> Public Function DataColumns(table As DataTable) As IList(Of DataColumn)
            Return table.Columns.Cast(Of DataColumn).ToList
        End Function

        <Extension> Public Function GetColumnByName(table As DataTable, name As String) As DataColumn
            Return table.Columns(name)
        End Function

        <Extension> Public Function GetItem(Of T)(row As DataRow, column As DataColumn) As T
            Return ConvertTo(Of T)(row(column))
        End Function

        <Extension> Public Function GetItem(Of T)(row As DataRow, columnName As String) As T
            Return ConvertTo(Of T)(row(columnName))
        End Function

        ''' <summary>The row's value of the column as T when the row's table has that column and the value is not null, else defaultValue.</summary>
        <Extension> Public Function GetValueIfExistsColumn(Of T)(row As DataRow, columnName As String, defaultValue As T) As T
            If Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then Return defaultValue
            Return ConvertTo(Of T)(row(columnName))
        End Function

        <Extension> Public Function ToDataTable(Of TRow As IDictionary(Of String, Object))(rows As IEnumerable(Of TRow), Optional tableName As String = Nothing) As DataTable
            Dim result As New DataTable(tableName)
            For Each key In rows.SelectMany(Function(r) r.Keys).Distinct
                Dim types = rows.Where(Function(r) r.ContainsKey(key) AndAlso r(key) IsNot Nothing).Select(Function(r) r(key).GetType).Distinct.ToList
                result.Columns.Add(key, If(types.Count = 1, types.Single, GetType(Object)))
            Next
            For Each r In rows
                Dim row = result.NewRow
                For Each pair In r
                    row(pair.Key) = If(pair.Value, DBNull.Value)
                Next
                result.Rows.Add(row)
            Next
            Return result
        End Function

    End Module

End Namespace

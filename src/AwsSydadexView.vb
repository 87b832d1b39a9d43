Imports System.Reflection
Imports Sydadex.Sql

''' <summary>
''' Base of the Aws$ views: one row per model of type T, with a column per name in PropertyNames
''' (the model's scalar properties unless a view names others) plus those its KeyValue pairs add.
''' </summary>
Public MustInherit Class AwsSydadexView(Of T)
    Inherits DataTableSydadexView

    Private Result As DataTable
    Private _Client As AmazonClient

    Protected ReadOnly Property Client As AmazonClient
        Get
            If _Client Is Nothing Then _Client = New AmazonClient
            Return _Client
        End Get
    End Property

    Public MustOverride Sub FillRows(context As ISharedContext)

    Public Overridable ReadOnly Property PropertyNames As IEnumerable(Of String)
        Get
            Return ScalarProperties.Select(Function(p) p.Name)
        End Get
    End Property

    ''' <summary>
    ''' Properties holding one value: primitives, text, dates, enums and the SDK's constant classes.
    ''' </summary>
    Public ReadOnly Property ScalarProperties As IEnumerable(Of PropertyInfo)
        Get
            Return GetType(T).GetProperties.Where(Function(p) p.GetIndexParameters.Length = 0 AndAlso IsScalar(p.PropertyType)).ToList
        End Get
    End Property

    Public Overrides Function Table(context As ISharedContext) As DataTable
        Result = New DataTable(GetType(T).Name)
        For Each name In PropertyNames
            Result.Columns.Add(name, ColumnType(GetType(T).GetProperty(name).PropertyType))
        Next
        FillRows(context)
        Return Result
    End Function

    Public Function KeyValue(name As String, value As Object) As KeyValuePair(Of String, Object)
        Return New KeyValuePair(Of String, Object)(name, value)
    End Function

    Public Sub AddRow(item As T, ParamArray values As KeyValuePair(Of String, Object)())
        For Each pair In values.Where(Function(v) Not Result.Columns.Contains(v.Key))
            Result.Columns.Add(pair.Key, If(pair.Value Is Nothing, GetType(Object), ColumnType(pair.Value.GetType)))
        Next
        Dim row = Result.NewRow
        For Each name In PropertyNames
            row(name) = Cell(GetType(T).GetProperty(name).GetValue(item))
        Next
        For Each pair In values
            row(pair.Key) = Cell(pair.Value)
        Next
        Result.Rows.Add(row)
    End Sub

    Public Sub AddRows(items As IEnumerable(Of T))
        For Each item In items.EmptyIfNull
            AddRow(item)
        Next
    End Sub

    Private Shared Function IsScalar(type As Type) As Boolean
        type = If(Nullable.GetUnderlyingType(type), type)
        Return ColumnType(type) IsNot GetType(String) OrElse type Is GetType(String) OrElse type.IsEnum OrElse GetType(Amazon.Runtime.ConstantClass).IsAssignableFrom(type)
    End Function

    ''' <summary>
    ''' Numbers, booleans, text and dates keep their type; anything else is shown as text.
    ''' </summary>
    Private Shared Function ColumnType(type As Type) As Type
        type = If(Nullable.GetUnderlyingType(type), type)
        Return If(type.IsPrimitive OrElse {GetType(Decimal), GetType(Date), GetType(DateTimeOffset)}.Contains(type), type, GetType(String))
    End Function

    ''' <summary>
    ''' Constant classes and enums give their value; other objects their JSON.
    ''' </summary>
    Private Shared Function Cell(value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If ColumnType(value.GetType) IsNot GetType(String) OrElse TypeOf value Is String Then Return value
        If TypeOf value Is Amazon.Runtime.ConstantClass OrElse value.GetType.IsEnum Then Return value.ToString
        Return System.Text.Json.JsonSerializer.Serialize(value)
    End Function

End Class

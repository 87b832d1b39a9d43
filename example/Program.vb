' Plays the engine's part: finds a view, table function or command by its Name/SDL attribute (or
' class name), sets the Name=Value properties, runs it with a console-logged EngineContext and prints
' the table. "Data=rows.csv" hands in Data rows; "--to EXCEL DISPLAY" prints the HTML of the table,
' "--to EXCEL TARGET <location>" saves it as a workbook.
Imports Sydadex.Common
Imports Sydadex.Sql

Public Module Program

    ''' <summary>
    ''' Loads the DralaZa assembly first, then searches Statics.ConcreteTypes(Object). A type
    ''' matches when its Name attribute's name, or failing that its SDL attribute's name, equals the
    ''' argument without regard to case. It also matches when it sits in the DralaZa namespace with
    ''' exactly that class name, compared case-sensitively. The first match wins, and Nothing comes
    ''' back when none matches.
    ''' </summary>
    Public Function Find(name As String) As Type
        Reflection.Assembly.Load("DralaZa")
        Return Statics.ConcreteTypes(GetType(Object)).FirstOrDefault(
            Function(t) String.Equals(If(t.GetAttribute(Of NameAttribute)?.Name, t.GetAttribute(Of SDL)?.Name), name, StringComparison.OrdinalIgnoreCase) OrElse
                        (t.Namespace = "DralaZa" AndAlso t.Name = name))
    End Function

    ''' <summary>A text turned into the property's type: a CSV file for Data, a location, or any type made from a text.</summary>
    Public Function ConvertValue(text As String, type As Type) As Object
        ' The checks run in order: Data (IQueryStatement) reads the text as a CSV path, and
        ' FileLocation is made from the text. Then a nullable type is unwrapped, so an Integer?
        ' setting parses as Integer.
        If type Is GetType(IQueryStatement) Then Return New DataTableQueryStatement(ReadCsv(text))
        If type Is GetType(FileLocation) Then Return text.ToFileLocation()
        Dim target = Nullable.GetUnderlyingType(type)
        If target Is Nothing Then target = type
        If target.IsEnum Then Return [Enum].Parse(target, text, True)
        ' The invariant culture means "1.5" gives 1.5 whatever the machine's locale.
        If GetType(IConvertible).IsAssignableFrom(target) Then Return Convert.ChangeType(text, target, Globalization.CultureInfo.InvariantCulture)
        ' This is the last resort: the first concrete type for target that has a constructor
        ' taking one String. If no type has one, made is Nothing and the Invoke throws.
        Dim made = Statics.ConcreteTypes(target).Select(Function(t) t.GetConstructor({GetType(String)})).FirstOrDefault(Function(c) c IsNot Nothing)
        Return made.Invoke({text})
    End Function

    Public Function ReadCsv(path As String) As DataTable
        ' Blank lines are dropped, and the first remaining line gives the column names. Every
        ' value is trimmed text and quotes are not handled. For example, "id, size" then "1, 20"
        ' gives columns id and size and one row ("1", "20").
        Dim lines = IO.File.ReadAllLines(path).Where(Function(l) l.Trim <> "").ToList
        Dim table As New DataTable
        For Each header In lines(0).Split(","c)
            table.Columns.Add(header.Trim)
        Next
        For Each line In lines.Skip(1)
            ' A line with more fields than headers makes Rows.Add throw. A line with fewer fields
            ' leaves the last columns null.
            table.Rows.Add(line.Split(","c).Select(Function(v) CObj(v.Trim)).ToArray)
        Next
        Return table
    End Function

    ''' <summary>Makes the named object and sets its Name=Value properties and fields.</summary>
    Public Function Create(name As String, settings As IEnumerable(Of String)) As Object
        Dim type = Find(name)
        If type Is Nothing Then Throw New ArgumentException($"No view, table function or command is named {name}.")
        Dim result = Activator.CreateInstance(type)
        For Each setting In settings
            ' Each setting splits at its first "=", so "Filter=a=b" sets Filter to "a=b". A
            ' setting with no "=" gives at = -1, and Substring throws.
            Dim at = setting.IndexOf("="c)
            Dim key = setting.Substring(0, at), value = setting.Substring(at + 1)
            Dim flags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase
            ' Names match without regard to case, and a property wins over a field of the same
            ' name.
            Dim prop = type.GetProperty(key, flags), field = type.GetField(key, flags)
            If prop IsNot Nothing Then
                prop.SetValue(result, ConvertValue(value, prop.PropertyType))
            ElseIf field IsNot Nothing Then
                field.SetValue(result, ConvertValue(value, field.FieldType))
            Else
                Throw New ArgumentException($"{name} has no setting named {key}.")
            End If
        Next
        Return result
    End Function

    ''' <summary>Runs a view, table function or command; a command gives no table.</summary>
    Public Function Run(target As Object, context As EngineContext) As DataTable
        ' Views get the context, table functions are called without it, and anything else is taken
        ' as an EngineAction. That last cast throws when the object is none of these.
        If TypeOf target Is DataTableSydadexView Then Return DirectCast(target, DataTableSydadexView).Table(context)
        If TypeOf target Is ICustomFunctionTable Then Return DirectCast(target, ICustomFunctionTable).Table()
        DirectCast(target, EngineAction).Execute(context)
        Return Nothing
    End Function

    Public Sub Print(table As DataTable)
        Console.WriteLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray.Select(Function(v) If(v Is DBNull.Value, "", v.ToString))))
        Next
        Console.WriteLine($"({table.Rows.Count} rows)")
    End Sub

    Public Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: Example NAME [Property=Value ...] [--to ""EXCEL DISPLAY"" | --to ""EXCEL TARGET"" LOCATION]")
            ' Exit code 2 marks a missing name; a run that completes returns 0.
            Return 2
        End If
        Dim toAt = Array.IndexOf(args, "--to")
        ' Settings are the arguments between the name and "--to", or up to the end. For example,
        ' {"V", "A=1", "--to", "EXCEL DISPLAY"} gives toAt = 2, and Take(1) keeps only "A=1".
        Dim settings = args.Skip(1).Take(If(toAt < 0, args.Length, toAt) - 1)
        Dim context As New EngineContext() With {.Connection = New DatasourceSqlServer()}
        Dim table = Run(Create(args(0), settings), context)
        ' A command gives no table, so nothing is printed or saved.
        If table Is Nothing Then Return 0
        If toAt < 0 Then
            Print(table)
        ElseIf TypeOf Create(args(toAt + 1), {}) Is HtmlDisplay Then
            Dim display = DirectCast(Create(args(toAt + 1), {}), HtmlDisplay)
            display.DataTable = table
            Console.WriteLine(display.GetContent().ToString())
        Else
            Dim output = DirectCast(Create(args(toAt + 1), {$"Location={args(toAt + 2)}"}), FileTarget)
            Dim ds As New DataSet
            ' SaveDataset takes a DataSet, so the single table is wrapped in one.
            ds.Tables.Add(table)
            output.SaveDataset(ds)
            Console.WriteLine(output.SaveActionDescription() & ": " & output.Location.Localizator)
        End If
        Return 0
    End Function

End Module

' Stands in for the engine's object and collection helpers.
Imports System.Runtime.CompilerServices

Namespace Sydadex.Sql

    Public Module ExtensionesDeObject_Sql

        <Extension> Public Function IfIsNull(Of T)(value As T, defaultValue As T) As T
            Return If(value Is Nothing, defaultValue, value)
        End Function

        <Extension> Public Function IfIsNull(Of T)(value As T, defaultValue As Func(Of T)) As T
            Return If(value Is Nothing, defaultValue(), value)
        End Function

        <Extension> Public Function IsNull(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

    End Module

End Namespace

Namespace Sydadex.Common

    Public Module CollectionExtensions

        <Extension> Public Function IsIn(Of T)(value As T, ParamArray items As T()) As Boolean
            Return items.Contains(value)
        End Function

        <Extension> Public Function IsIn(Of T)(value As T, items As IEnumerable(Of T)) As Boolean
            Return items.Contains(value)
        End Function

        <Extension> Public Function TrimAllWhitespace(items As String()) As String()
            Return items?.Select(Function(s) s?.Trim).ToArray
        End Function

        <Extension> Public Function EmptyIfNull(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
            Return If(items, Enumerable.Empty(Of T))
        End Function

        <Extension> Public Function IsNotNullOrEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
            Return items IsNot Nothing AndAlso items.Any
        End Function

        <Extension> Public Function NullIfEmpty(Of T)(items As List(Of T)) As List(Of T)
            Return If(items Is Nothing OrElse items.Count = 0, Nothing, items)
        End Function

        <Extension> Public Function SkipNulls(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
            Return items.Where(Function(i) i IsNot Nothing)
        End Function

        <Extension> Public Function FirstNotNull(Of T)(items As IEnumerable(Of T)) As T
            Return items.FirstOrDefault(Function(i) i IsNot Nothing)
        End Function

        <Extension> Public Function AllButLast(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
            Return items.SkipLast(1)
        End Function

        <Extension> Public Sub ForEach(Of T)(items As IEnumerable(Of T), action As Action(Of T))
            For Each item In items
                action(item)
            Next
        End Sub

        <Extension> Public Function Range(count As Integer, start As Integer) As IEnumerable(Of Integer)
            Return Enumerable.Range(start, count)
        End Function

    End Module

End Namespace

' Stands in for the engine's JSON and XML helpers: JSON paths to tables, HTML read as XHTML through HtmlAgilityPack.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization.Metadata
Imports System.Text.RegularExpressions

Namespace Sydadex.Common

    ''' <summary>
    ''' JSON paths: "$" then ".name", "[n]" and "[*]" steps; "[*]" on an object gives one {"key", "value"} object per member.
    ''' </summary>
    Public Class JsonPath

        ''' <summary>The last step of a column path: "limit" for "value.limit".</summary>
        Public Shared Function GetColumnName(path As String) As String
            Return path.Trim.Split("."c).Last
        End Function

        Public Shared Function SelectElements(element As JsonElement, path As String) As IEnumerable(Of JsonElement)
            Dim current As IEnumerable(Of JsonElement) = {element}
            For Each m As Match In Regex.Matches(path.Trim.TrimStart("$"c), "([^.\[\]]+)|\[(\*|\d+)\]")
                Dim name = m.Groups(1).Value
                Dim index = m.Groups(2).Value
                If m.Groups(1).Success Then
                    current = current.Where(Function(e) e.ValueKind = JsonValueKind.Object AndAlso e.TryGetProperty(name, Nothing)).Select(Function(e) e.GetProperty(name))
                ElseIf index = "*" Then
                    current = current.SelectMany(Function(e) If(e.ValueKind = JsonValueKind.Array, e.EnumerateArray,
                        If(e.ValueKind = JsonValueKind.Object, e.EnumerateObject.Select(Function(p) JsonSerializer.SerializeToElement(New Dictionary(Of String, JsonElement) From {{"key", JsonSerializer.SerializeToElement(p.Name)}, {"value", p.Value}})), {})))
                Else
                    current = current.Where(Function(e) e.ValueKind = JsonValueKind.Array AndAlso e.GetArrayLength > CInt(index)).Select(Function(e) e(CInt(index)))
                End If
            Next
            Return current.ToList
        End Function

        Friend Shared Function CellValue(found As IEnumerable(Of JsonElement)) As Object
            If Not found.Any Then Return DBNull.Value
            Dim e = found.First
            Select Case e.ValueKind
                Case JsonValueKind.String : Return e.GetString
                Case JsonValueKind.Number : Return If(e.TryGetInt64(Nothing), CObj(e.GetInt64), e.GetDouble)
                Case JsonValueKind.True, JsonValueKind.False : Return e.GetBoolean
                Case JsonValueKind.Null : Return DBNull.Value
                Case Else : Return e.GetRawText
            End Select
        End Function

    End Class

    Public Module JsonXmlExtensions

        Private ReadOnly SerializeOptions As JsonSerializerOptions = CreateSerializeOptions()

        Private Function CreateSerializeOptions() As JsonSerializerOptions
            Dim resolver As New DefaultJsonTypeInfoResolver
            resolver.Modifiers.Add(Sub(info) info.Properties.Where(Function(p) p.AttributeProvider?.IsDefined(GetType(NoSerializeAttribute), True)).ToList.ForEach(Sub(p) info.Properties.Remove(p)))
            Return New JsonSerializerOptions With {.WriteIndented = True, .TypeInfoResolver = resolver}
        End Function

        <Extension> Public Function ToJsonElement(json As String) As JsonElement
            Using document = JsonDocument.Parse(json)
                Return document.RootElement.Clone
            End Using
        End Function

        <Extension> Public Function JsonPath(element As JsonElement, path As String) As IEnumerable(Of JsonElement)
            Return Common.JsonPath.SelectElements(element, path)
        End Function

        <Extension> Public Function JsonSerialize(value As Object) As String
            Return JsonSerializer.Serialize(value, If(value?.GetType, GetType(Object)), SerializeOptions)
        End Function

        ''' <summary>One row per element that path selects, one column per column path (taken from each row element).</summary>
        <Extension> Public Function ToDataTable(element As JsonElement, path As String, columns As IEnumerable(Of String)) As DataTable
            Dim result As New DataTable
            Dim paths = If(columns?.ToList, New List(Of String) From {"$"})
            For Each column In paths
                result.Columns.Add(If(columns Is Nothing, "json", Common.JsonPath.GetColumnName(column)), GetType(Object))
            Next
            For Each row In Common.JsonPath.SelectElements(element, path)
                result.Rows.Add(paths.Select(Function(c) Common.JsonPath.CellValue(Common.JsonPath.SelectElements(row, c))).ToArray)
            Next
            Return result
        End Function

        <Extension> Public Function ToDataTable(element As JsonElement, path As String, columns As String) As DataTable
            Return element.ToDataTable(path, columns?.Split(";"c).TrimAllWhitespace)
        End Function

        ''' <summary>The HTML read by HtmlAgilityPack as an XHTML document of its elements, attributes and texts (entities decoded).</summary>
        <Extension> Public Function ToXHTML(html As String) As XDocument
            Dim document As New HtmlAgilityPack.HtmlDocument
            document.LoadHtml(html)
            Dim root = document.DocumentNode.Element("html")
            Return New XDocument(If(root Is Nothing, New XElement("html", document.DocumentNode.ChildNodes.Select(AddressOf ToXNode)), ToXNode(root)))
        End Function

        Private Function ToXNode(node As HtmlAgilityPack.HtmlNode) As XNode
            Select Case node.NodeType
                Case HtmlAgilityPack.HtmlNodeType.Element
                    Dim element As New XElement(Xml.XmlConvert.EncodeLocalName(node.Name), node.ChildNodes.Select(AddressOf ToXNode))
                    For Each attribute In node.Attributes
                        element.SetAttributeValue(Xml.XmlConvert.EncodeLocalName(attribute.Name), HtmlAgilityPack.HtmlEntity.DeEntitize(attribute.Value))
                    Next
                    Return element
                Case HtmlAgilityPack.HtmlNodeType.Text
                    Return New XText(HtmlAgilityPack.HtmlEntity.DeEntitize(node.InnerText))
                Case Else
                    Return Nothing
            End Select
        End Function

        <Extension> Public Function ToXml(document As XDocument) As String
            Return document.ToString
        End Function

        ''' <summary>
        ''' The document as JSON (an element becomes its text, or an object with "@attribute", "#text" and one member per
        ''' child name, an array when the name repeats), then ToDataTable on the JSON.
        ''' </summary>
        <Extension> Public Function ToDataTable(document As XDocument, path As String, columns As IEnumerable(Of String)) As DataTable
            Dim root As New JsonObject From {{document.Root.Name.LocalName, ToJsonNode(document.Root)}}
            Return JsonSerializer.SerializeToElement(root).ToDataTable(path, columns)
        End Function

        Private Function ToJsonNode(element As XElement) As JsonNode
            If Not element.HasElements AndAlso Not element.HasAttributes Then Return JsonValue.Create(element.Value)
            Dim result As New JsonObject
            For Each attribute In element.Attributes.Where(Function(a) Not a.IsNamespaceDeclaration)
                result("@" & attribute.Name.LocalName) = attribute.Value
            Next
            For Each group In element.Elements.GroupBy(Function(e) e.Name.LocalName)
                result(group.Key) = If(group.Count = 1, ToJsonNode(group.First), New JsonArray(group.Select(AddressOf ToJsonNode).ToArray))
            Next
            Dim text = String.Concat(element.Nodes.OfType(Of XText).Select(Function(t) t.Value)).Trim
            If text <> "" Then result("#text") = text
            Return result
        End Function

        <Extension> Public Function ToSingleCellDataTable(value As Object, columnName As String) As DataTable
            Dim result As New DataTable
            result.Columns.Add(columnName, If(value?.GetType, GetType(Object)))
            result.Rows.Add(value)
            Return result
        End Function

        <Extension> Public Function AddElement(parent As XElement, child As XElement) As XElement
            parent.Add(child)
            Return child
        End Function

        <Extension> Public Sub AddAttribute(element As XElement, name As String, value As Object)
            element.SetAttributeValue(name, value)
        End Sub

        <Extension> Public Sub AddText(element As XElement, text As String)
            element.Add(New XText(text))
        End Sub

    End Module

End Namespace

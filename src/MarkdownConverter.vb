' Converts Markdown to HTML with Markdig's advanced extensions, building a new pipeline on every
' call and trimming trailing whitespace from the output.
Imports Markdig
Imports Sydadex.Common
Imports Crono.Sql

Public Class MarkdownConverter
    Implements IStatic
    Implements IMarkdownConverter

    Private Function MarkDownTransform(markdownText As String, uriResolver As Func(Of String, String)) As String Implements IMarkdownConverter.MarkDownTransform
        Dim pipeline = New MarkdownPipelineBuilder().UseAdvancedExtensions.Build
        Return Markdig.Markdown.ToHtml(markdownText, pipeline).TrimEnd
    End Function

End Class

Imports Sydadex.Common

Public Class TranslateTests
    ''' <summary>
    ''' Target comes before source in the call, and "Chrono" or "Cronos" must come out as Sydadex in
    ''' either direction.
    ''' </summary>
    <Theory>
    <InlineData("Es SQL Chrono", Languages.English, Languages.Spanish, "It is Sydadex SQL")>
    <InlineData("Welcome to Cronos", Languages.Spanish, Languages.English, "Bienvenido a Sydadex")>
    Public Async Function TranslatesAndNamesTheProduct(text As String, target As Languages, source As Languages, expected As String) As Task
        Assert.Equal(expected, Await Translate.TranslateTextAsync(text, target, source))
    End Function
End Class

Imports Sydadex.Common
Imports Sydadex.Sql
Imports Google.Apis.Services
Imports Google.Cloud.Translation.V2
Imports Google.Apis.Translate.v2.Data
Imports Google.Cloud.Translation.V2.TranslationClientImpl
Imports Google.Apis.Translate.v2


''' <summary>
''' Translates text through the Google Cloud Translation V2 client and then fixes product names in
''' the result. A single shared client is built with an API key and a base URL read from the
''' GOOGLE_TRANSLATE_URL environment variable. The instance method implements ITranslate, and the
''' shared async method runs the same work on a thread-pool task.
''' </summary>
Public Class Translate
    Implements IStatic, ITranslate

#Region "Client"

    ''' <summary>
    ''' Created once when the class is first used, and shared by every call.
    ''' </summary>
    Public Shared ReadOnly Property Client As TranslationClient = TranslationClient(ApiKeySydadexGoogleTranslate)
    Private Const ApiKeySydadexGoogleTranslate = "YOUR_GOOGLE_TRANSLATE_API_KEY"


    ''' <summary>
    ''' Uses the service's default translation model.
    ''' </summary>
    Private Shared Function TranslationClient(apiKey) As TranslationClient
        Return New TranslationClientImpl(
            New TranslateService(New BaseClientService.Initializer() With
            {
                .BaseUri = Environment.GetEnvironmentVariable("GOOGLE_TRANSLATE_URL"),
                .ApplicationName = "Sydadex Translate",
                .ApiKey = apiKey
            }), TranslationModel.ServiceDefault)
    End Function


#End Region

#Region "Translate"

    Private Function TranslateText(text As String, targetLanguage As Languages, sourceLanguage As Languages) As String Implements ITranslate.TranslateText
        Dim res = Client.TranslateText(text, targetLanguage.CodeAttribute, sourceLanguage.CodeAttribute)
        Dim translation = res.TranslatedText

        ' Keeps a leading capital from the source, so "Hola" gives "Hello" even if the service
        ' answers in lowercase.
        If text.IsFirstLetterCapitalized() Then translation = translation.CapitalizeFirstLetter

        ' The replacements are case-sensitive and run in order, so each one sees the earlier
        ' results: "SQL Chrono" becomes "SQL Sydadex" here and then "Sydadex SQL" below.
        If translation.Contains("Chrono") Then translation = translation.Replace("Chrono", "Sydadex")
        If translation.Contains("Cronos") Then translation = translation.Replace("Cronos", "Sydadex")
        ' The form with the article must run before the bare word, otherwise "die" would be left
        ' before "Sydadex Analysis".
        If translation.Contains("die Cronoanalyse") Then translation = translation.Replace("die Cronoanalyse", "Sydadex Analysis")
        If translation.Contains("Cronoanalyse") Then translation = translation.Replace("Cronoanalyse", "Sydadex Analysis")
        If translation.Contains("SQL Sydadex") Then translation = translation.Replace("SQL Sydadex", "Sydadex SQL")
        If translation.Contains("Sydadex-Analyse") Then translation = translation.Replace("Sydadex-Analyse", "Sydadex Analysis")
        Return translation
    End Function

    Public Shared Async Function TranslateTextAsync(text As String, targetLanguage As Languages, sourceLanguage As Languages) As Task(Of String)
        ' Task.Run keeps the blocking translation call off the calling thread.
        Return Await Task.Run(Function() Common.Statics.Translate.TranslateText(text, targetLanguage, sourceLanguage))
    End Function

#End Region

End Class

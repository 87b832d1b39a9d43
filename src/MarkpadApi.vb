' Wraps a site API at BaseUrl and an S3 bucket for Markpad files. API calls build a URL under
' ApiUrl and read a typed result through JsonSydadexDeserialize; SiteUrl gives a site's address.
' Upload and presigned-URL helpers share GetMarkpadKey, so links point at the keys uploads used.
Imports System.IO
Imports Sydadex.Common
Imports Sydadex.Sql

Public MustInherit Class MarkpadApi
	Implements IStatic
	Friend Shared BaseUrl As Uri = "https://pages.example".ToUri

	''' <summary>
	''' Recomputed on each read, so changing BaseUrl also moves every API call.
	''' </summary>
	Private Shared ReadOnly Property ApiUrl As Uri
		Get
			Return BaseUrl.CombineUrl("api")
		End Get
	End Property

	Public Shared Function Sites() As IEnumerable(Of String)
		Return ApiUrl.CombineUrl("sites").JsonSydadexDeserialize(Of IEnumerable(Of String))()
	End Function

	Public Shared Function CheckAvailability(siteName As String) As Boolean
		Return ApiUrl.CombineUrl($"availability/{siteName}").JsonSydadexDeserialize(Of Boolean)()
	End Function

	Public Shared Function CreateSite(siteName As String) As String
		Return ApiUrl.CombineUrl($"create-site/{siteName}").JsonSydadexDeserialize(Of String)()
	End Function

	Public Shared Function DeleteSite(siteName As String) As String
		Return ApiUrl.CombineUrl($"delete-site/{siteName}").JsonSydadexDeserialize(Of String)()
	End Function

	Public Shared Function Publish(siteName As String, filename As String) As String
		Return ApiUrl.CombineUrl($"publish-site/{siteName}/{filename}").JsonSydadexDeserialize(Of String)()
	End Function

	Public Shared Function SiteUrl(siteName As String) As Uri
		' Nothing yields Nothing; otherwise the trimmed name gets one trailing slash.
		Return If(siteName Is Nothing, Nothing, BaseUrl.CombineUrl(siteName.TrimSlashes & "/"))
	End Function

	''' <summary>
	''' For example, "notes.md" becomes the key "Markpad/notes.md".
	''' </summary>
	Private Shared Function GetMarkpadKey(filename As String) As String
		Return $"Markpad/{filename}".NoTranslate
	End Function

	''' <summary>
	''' Only the file name is used, so same-named files share a key.
	''' </summary>
	Public Shared Sub PushToS3(file As FileInfo)
		AmazonS3PublicWriteBucket.PutObject(GetMarkpadKey(file.Name), file)
	End Sub
	Public Shared Sub PushToS3(filename As String, stream As Stream)
		AmazonS3PublicWriteBucket.PutObject(GetMarkpadKey(filename), stream)
	End Sub
	Public Shared Function GetS3Url(client As AmazonClient, filename As String) As Uri
		Dim key = GetMarkpadKey(filename)
		Return AmazonS3PublicWriteBucket.GetPreSignedUrl(client, key)
	End Function

End Class

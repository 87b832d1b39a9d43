' Fetches the GitHub rate_limit endpoint and returns one row per resource with its limit, used and
' remaining counts, plus the reset time as a date.
Imports Sydadex.Common
Imports Sydadex.Sql

<Name("Github$RateLimit")>
Public Class GithubRateLimitSydadexView
	Inherits DataTableSydadexView
	Public Sub New()
	End Sub

	Public Overrides Function Table(context As ISharedContext) As DataTable
		' The relative "rate_limit" resolves against ApiUrl, and the Authorization header is added
		' only when a token is configured.
		Dim location As UriLocation = New Uri(GitHubToken.ApiUrl, "rate_limit").ToFileLocation
		Dim token = Config.GitHubToken.Token
		If token IsNot Nothing Then
			location.HttpHeader = $"Authorization: token {token}".NoTranslate
		End If

		Dim content = location.ReadAllText.ToJsonElement
		Dim message As New ContentLogMessage(String.Format(Language.Literals.ReadingParameter, location.Localizator), content) With {
			.Source = location
		}
		context.Logger.WriteLine(message)
		Dim result = content.ToDataTable(
			"$.resources[*]",
			"key;value.limit;value.used;value.remaining;value.reset")

		' Each Unix epoch reset value is converted into the new ResetTime column, and then the raw
		' reset column is dropped.
		Dim resetTimeColumn = result.AddColumn(Of Date?)("ResetTime")
		Dim resetSerialColumn = result.GetColumnByName("reset")
		For Each row In result.DataRows
			Dim resetTimeSerial = row.GetItem(Of Long)(resetSerialColumn)
			row(resetTimeColumn) = resetTimeSerial.UnixEpochToDateTime()
		Next

		result.Columns.Remove(resetSerialColumn)

		Return result
	End Function
End Class

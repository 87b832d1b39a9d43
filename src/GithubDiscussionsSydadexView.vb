' Lists a repository's discussions as a DataTable, with one row per discussion holding number,
' ids, category, title, dates, closed flag and link.
Imports Sydadex.Common
Imports Sydadex.Sql

<Name("Github$Discussions")>
Public Class GithubDiscussionsSydadexView
	Inherits GithubSydadexView
	Public Property IncludeBody As Boolean = False

	Public Overrides Function IndividualTable(context As ISharedContext) As DataTable
		Dim data As New List(Of Dictionary(Of String, Object))
		For Each item In Repository().GetDiscussions
			data.Add(New Dictionary(Of String, Object) From {
				{"Number", item.Number},
				{"Id", item.Id},
				{"CategoryName", item.Category.Name},
				{"CategoryId", item.Category.Id},
				{"Title", item.Title},
				{"CreationDate", item.CreationDate},
				{"UpdatedDate", item.UpdatedDate},
				{"IsClosed", item.IsClosed},
				{"Url", item.Url}
			})
			' Body is added to the row just built only when IncludeBody is set, so the column
			' appears only then.
			If IncludeBody Then data.Last.Add("Body", item.Body)
		Next

		Return data.ToDataTable()
	End Function
End Class

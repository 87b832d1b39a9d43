' Lists the entries of the tree identified by Sha in the configured repository, one row each with
' name, path, size, blob and mode. GetTreeItems reads an updated bare mirror when UseMirror is set
' and the repository otherwise. IndividualTable caps the count with Limit and logs progress, and
' the (parent, row) constructor copies settings from same-named row columns, falling back to the
' parent.
Imports Sydadex.Common
Imports Sydadex.Sql

<Name("Github$TreeItems")>
Public Class GithubTreeItemsSydadexView
	Inherits GithubSydadexView
	Public Property UseMirror As Boolean
	Public Property Sha As String
	Public Property Limit As Integer = Integer.MaxValue

	Public Sub New()

	End Sub

	Public Sub New(parent As GithubTreeItemsSydadexView, row As DataRow)
		RepositoryOwner = row.GetValueIfExistsColumn(NameOf(RepositoryOwner), parent.RepositoryOwner)
		RepositoryName = row.GetValueIfExistsColumn(NameOf(RepositoryName), parent.RepositoryName)
		Limit = row.GetValueIfExistsColumn(Of Integer?)(NameOf(Limit), parent.Limit).Value
		Sha = row.GetValueIfExistsColumn(NameOf(Sha), parent.Sha)
		UseMirror = row.GetValueIfExistsColumn(NameOf(UseMirror), parent.UseMirror)
	End Sub

	Public Overrides Function IndividualTable(context As ISharedContext) As DataTable
		Dim recordCount = 0
		Dim fullName$ = $"{RepositoryOwner}/{RepositoryName}"
		Dim itemList As New List(Of Dictionary(Of String, Object))
		For Each item In GetTreeItems(context).Take(Limit)
			' The Sha column repeats the requested Sha on every row rather than holding a per-item
			' value.
			itemList.Add(New Dictionary(Of String, Object) From {
				{"RepositoryOwner", RepositoryOwner},
				{"RepositoryName", RepositoryName},
				{"Sha", Sha},
				{"Name", item.Name},
				{"Path", item.Path},
				{"Size", item.Size},
				{"Blob", item.Blob},
				{"Mode", item.Mode}
			})
			recordCount += 1
			' N0 adds group separators, so 1250 prints as 1,250 under an English culture; progress
			' is logged every 50 items and once at the end.
			If recordCount Mod 50 = 0 Then context.Logger.WriteLine($"Leídos {recordCount:N0} items de {fullName}")
		Next

		context.Logger.WriteLine($"Leídos {recordCount:N0} items de {fullName}")

		Return itemList.ToDataTable
	End Function

	Private Function GetTreeItems(context As EngineContext) As IEnumerable(Of CronodoroTreeItem)
		Dim repo = Repository()

		If UseMirror Then
			Return repo.GetUpdatedBareRepository(context).GetTreeItems(Sha)
		Else
			context.Logger.WriteLine(String.Format(Language.Literals.GettingCommitsOfParameterParenthesesWithOctokit, repo.FullName))
			Return repo.GetTreeItems(Sha)
		End If
	End Function
End Class

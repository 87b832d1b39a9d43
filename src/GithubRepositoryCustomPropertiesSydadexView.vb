' Produces one row per custom property per repository, with owner, name, property name and value.
' Repos sets the scope: the single configured repository, or every repository the client returns
' when both owner and name are empty.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Octokit

<Name("Github$RepositoryCustomProperties")>
Public Class GithubRepositoryCustomPropertiesSydadexView
	Inherits GithubSydadexView
	Public Sub New()
	End Sub

	Public Sub New(parent As GithubRepositoryCustomPropertiesSydadexView, row As DataRow)
		RepositoryOwner = row.GetValueIfExistsColumn(NameOf(RepositoryOwner), parent.RepositoryOwner)
		RepositoryName = row.GetValueIfExistsColumn(NameOf(RepositoryName), parent.RepositoryName)
	End Sub

	Public Overrides Function IndividualTable(context As ISharedContext) As DataTable
		Dim token = GithubToken()
		Dim client = token.OctokitClient
		Dim data As New List(Of Dictionary(Of String, Object))
		' Reflection on CustomPropertyValue.Value supplies both the column name and its contents,
		' so the column is named Value.
		Dim value = GetType(CustomPropertyValue).GetProperty(NameOf(CustomPropertyValue.Value))

		For Each repo In Repos(client)
			context.Logger.WriteLine(String.Format("Se leen las CustomProperties de {0}", repo.FullName))

			For Each item In client.GetCustomProperties(repo)
				data.Add(New Dictionary(Of String, Object) From {
					{"RepositoryOwner", repo.Owner.Login},
					{"RepositoryName", repo.Name},
					{"PropertyName", item.PropertyName},
					{value.Name, value.Get(item)}
				})
			Next
		Next

		Return data.ToDataTable()
	End Function

	Private Function Repos(client As GitHubClient) As IEnumerable(Of Octokit.Repository)
		' Repository() is called twice here and builds a new GithubRepository each time.
		If Repository() IsNot Nothing Then
			Return {Repository().OctokitRepository}
		Else
			Return client.GetAllRepositories
		End If
	End Function
End Class

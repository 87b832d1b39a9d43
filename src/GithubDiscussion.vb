Imports System.Text.Json

''' <summary>
''' A discussion or issue node of the GraphQL answers of GithubGraphQL.
''' </summary>
Public Class GithubDiscussion
	Public Property Id As String
	Public Property Number As Integer
	Public Property Title As String
	Public Property Body As String
	Public Property Url As String
	Public Property CreationDate As Date?
	Public Property UpdatedDate As Date?
	Public Property IsClosed As Boolean
	Public Property Category As GithubDiscussionCategory

	''' <summary>
	''' Required members (id, number, title, body, url, creationDate, updatedDate) make GetProperty
	''' throw KeyNotFoundException when absent; closed and category may be left out.
	''' </summary>
	Public Sub New(node As JsonElement)
		Dim value As JsonElement
		Id = node.GetProperty("id").GetString
		Number = node.GetProperty("number").GetInt32
		Title = node.GetProperty("title").GetString
		Body = node.GetProperty("body").GetString
		Url = node.GetProperty("url").GetString
		' A JSON null here deserializes to Nothing, so the property must be present but its date
		' may be empty.
		CreationDate = node.GetProperty("creationDate").Deserialize(Of Date?)
		UpdatedDate = node.GetProperty("updatedDate").Deserialize(Of Date?)
		' A node without closed gives False; a closed that is JSON null would make GetBoolean
		' throw.
		IsClosed = node.TryGetProperty("closed", value) AndAlso value.GetBoolean
		' Case-insensitive matching lets the JSON names id, name and slug fill Id, Name and Slug;
		' a new options object is made for each node.
		If node.TryGetProperty("category", value) Then Category = value.Deserialize(Of GithubDiscussionCategory)(New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
	End Sub
End Class

Public Class GithubDiscussionCategory
	Public Property Id As String
	Public Property Name As String
	Public Property Slug As String
End Class

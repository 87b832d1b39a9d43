Imports System.Text.Json

''' <summary>
''' A comment node of an issue, read through GraphQL.
''' </summary>
Public Class GithubIssueComment
	Public Property CommentId As Long
	Public Property IssueId As Long
	Public Property Author As String
	Public Property BodyText As String
	Public Property Url As String
	Public Property CreationDate As Date
	Public Property UpdatedDate As Date

	''' <summary>
	''' The date of the comment's last change.
	''' </summary>
	Public ReadOnly Property [Date] As Date
		Get
			Return UpdatedDate
		End Get
	End Property

	Public Sub New(node As JsonElement, issueId As Long)
		Me.IssueId = issueId
		CommentId = node.GetProperty("databaseId").GetInt64
		Author = node.GetProperty("author").GetProperty("login").GetString
		BodyText = node.GetProperty("bodyText").GetString
		Url = node.GetProperty("url").GetString
		CreationDate = node.GetProperty("createdAt").GetDateTime
		UpdatedDate = node.GetProperty("updatedAt").GetDateTime
	End Sub
End Class

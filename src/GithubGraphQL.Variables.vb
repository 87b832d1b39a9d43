Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Text.Json
Imports Sydadex
Imports Sydadex.Common
Imports Sydadex.Sql

Partial Public MustInherit Class GithubGraphQL
	Partial Public Class Variables
		''' <summary>
		''' Another member of the Variables object that GithubRepository.GetComments hands to
		''' GithubGraphQL.ExecuteQuery.
		''' </summary>
		Public Property ProjectId As String
		Public Property Login As String
	End Class
End Class

Imports System.Net.Mail

''' <summary>
''' A commit read from the API or from the bare mirror.
''' </summary>
Public Class CronodoroCommit
	Public Property Sha As String
	Public Property MailAddress As MailAddress
	Public Property Datetime As Date
	Public Property TreeSha As String
	Public Property Message As String
	Public Property Parents As String

	Public Sub New(commit As Octokit.GitHubCommit)
		Sha = commit.Sha
		MailAddress = New MailAddress(commit.Commit.Author.Email, commit.Commit.Author.Name)
		' Both constructors store the author's time in UTC, so commits from the API and from the
		' mirror compare alike.
		Datetime = commit.Commit.Author.Date.UtcDateTime
		TreeSha = commit.Commit.Tree.Sha
		Message = commit.Commit.Message
		' Parents is the parent shas joined by spaces; it is empty for a root commit.
		Parents = String.Join(" ", commit.Parents.Select(Function(p) p.Sha))
	End Sub

	Public Sub New(commit As LibGit2Sharp.Commit)
		Sha = commit.Sha
		MailAddress = New MailAddress(commit.Author.Email, commit.Author.Name)
		Datetime = commit.Author.When.UtcDateTime
		TreeSha = commit.Tree.Sha
		' Trailing line feeds are trimmed from the mirror's message only; the API's message is
		' kept as given.
		Message = commit.Message.TrimEnd(ControlChars.Lf)
		Parents = String.Join(" ", commit.Parents.Select(Function(p) p.Sha))
	End Sub
End Class

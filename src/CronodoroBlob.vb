''' <summary>
''' A blob of the bare mirror, with the newest commit that wrote it.
''' </summary>
Public Class CronodoroBlob
	Public Property Blob As String
	Public Property Size As Long
	Public Property LastCommit As String
	Public Property LastCommitDate As Date
	Public Property LastName As String
	Public Property LastPath As String
End Class

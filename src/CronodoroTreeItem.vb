''' <summary>
''' A file of a tree read from the API or from the bare mirror; Mode in octal as git writes it.
''' </summary>
Public Class CronodoroTreeItem
	Public Property Name As String
	Public Property Path As String
	Public Property Size As Long
	Public Property Blob As String
	Public Property Mode As String

	Public Sub New(item As Octokit.TreeItem)
		Name = IO.Path.GetFileName(item.Path)
		Path = item.Path
		Size = item.Size
		Blob = item.Sha
		Mode = item.Mode
	End Sub

	Public Sub New(entry As LibGit2Sharp.TreeEntry)
		Name = entry.Name
		Path = entry.Path
		Size = DirectCast(entry.Target, LibGit2Sharp.Blob).Size
		Blob = entry.Target.Sha
		Mode = Convert.ToString(CInt(entry.Mode), 8)
	End Sub
End Class

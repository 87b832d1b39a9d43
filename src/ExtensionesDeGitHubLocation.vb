Imports System.Runtime.CompilerServices
Imports Sydadex.Common
Imports Octokit

''' <summary>
''' What the GitHub file and directory locations share: their address, their client and their
''' reads of the contents API.
''' </summary>
Public Module ExtensionesDeGitHubLocation
	<Extension>
	Public Sub Initialize(location As IGitHubLocation, parent As IGitHubLocation, absolutePath As String)
		' The child takes the parent's repository and branch. Its path is the absolute path with
		' leading slashes removed.
		location.RepositoryOwner = parent.RepositoryOwner
		location.RepositoryName = parent.RepositoryName
		location.Branch = parent.Branch
		location.Path = absolutePath.TrimStart("/"c)
	End Sub

	<Extension>
	Public Sub Initialize(location As IGitHubLocation, path As GenericPathString)
		Dim text = path.Value.Substring(path.Value.IndexOf("://") + 3)
		Dim slash = If(text.Contains("/"c), text.IndexOf("/"c), text.Length)
		Dim drive = text.Substring(0, slash).Split("."c, 3)
		location.RepositoryOwner = drive(0)
		location.RepositoryName = drive(1)
		location.Branch = drive(2)
		' Math.Min keeps Substring in range when there is no slash, which gives an empty path (the
		' root).
		location.Path = Uri.UnescapeDataString(text.Substring(Math.Min(slash + 1, text.Length)))
	End Sub

	<Extension>
	Public Function GetUri(location As IGitHubLocation) As Uri
		Return New Uri($"github://{location.RepositoryOwner}.{location.RepositoryName}.{location.Branch}/{location.Path}")
	End Function

	<Extension>
	Public Function CreateClient(location As IGitHubLocation) As GitHubClient
		' Every call makes a new client from the configured token.
		Return CType(Config.GitHubToken, GitHubToken).OctokitClient
	End Function

	Private Function Contents(location As IGitHubLocation, client As GitHubClient) As IReadOnlyList(Of RepositoryContent)
		' An empty or "/"-only path asks for the root listing through the overload without a path.
		' .Result blocks, and API errors arrive wrapped in AggregateException, which callers
		' catch.
		Dim path = location.Path?.TrimEnd("/"c)
		If String.IsNullOrEmpty(path) Then Return client.Repository.Content.GetAllContentsByRef(location.RepositoryOwner, location.RepositoryName, location.Branch).Result
		Return client.Repository.Content.GetAllContentsByRef(location.RepositoryOwner, location.RepositoryName, path, location.Branch).Result
	End Function

	''' <summary>
	''' The sha of the file on its branch, Nothing when there is none.
	''' </summary>
	<Extension>
	Public Function GetLocationSha(location As IGitHubLocation, client As GitHubClient) As String
		Try
			' Only an entry whose path equals the location's exactly gives a sha, so a directory's
			' listing yields Nothing.
			Return Contents(location, client).FirstOrDefault(Function(c) c.Path = location.Path)?.Sha
		Catch ex As AggregateException When TypeOf ex.InnerException Is NotFoundException
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' As GetLocationSha, with Nothing also when the API refuses the request.
	''' </summary>
	<Extension>
	Public Function TryGetLocationSha(location As IGitHubLocation) As String
		Try
			' Any other API refusal is caught here as well, beyond the not-found case
			' GetLocationSha handles.
			Return location.GetLocationSha(location.CreateClient)
		Catch ex As AggregateException When TypeOf ex.InnerException Is ApiException
			Return Nothing
		End Try
	End Function

	<Extension>
	Public Function CheckExists(location As IGitHubLocation) As Boolean
		Try
			' An empty listing counts as not existing.
			Return Contents(location, location.CreateClient).Any
		Catch ex As AggregateException When TypeOf ex.InnerException Is NotFoundException
			Return False
		End Try
	End Function

	<Extension>
	Public Function DirectParentDirectory(location As IGitHubLocation) As IDirectoryLocation
		' The parent path keeps everything up to and including the last slash. For example,
		' "docs/a/b.md" gives "docs/a/", and "b.md" gives "", the root.
		Dim path = location.Path.TrimEnd("/"c)
		Return New GitHubDirectoryLocation With {.RepositoryOwner = location.RepositoryOwner, .RepositoryName = location.RepositoryName,
			.Branch = location.Branch, .Path = path.Substring(0, path.LastIndexOf("/"c) + 1)}
	End Function

	<Extension>
	Public Function GetFilesTopDirectory(location As GitHubDirectoryLocation) As IList(Of FileLocation)
		Return location.GetFiles("*", IO.SearchOption.TopDirectoryOnly).ToList
	End Function

	''' <summary>
	''' A directory's path ends with a slash.
	''' </summary>
	<Extension>
	Public Function UsablePath(content As RepositoryContent) As String
		' Type is a string enum, and Value gives the ContentType to compare.
		Return If(content.Type.Value = ContentType.Dir, content.Path & "/", content.Path)
	End Function

	<Extension>
	Public Sub AddItem(tree As NewTree, path As String, blob As BlobReference)
		' Every entry is added as a plain file blob; directories and executables are not written
		' this way.
		tree.Tree.Add(New NewTreeItem With {.Path = path, .Mode = Octokit.FileMode.File, .Type = TreeType.Blob, .Sha = blob.Sha})
	End Sub
End Module

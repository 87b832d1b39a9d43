' Exposes one file in a GitHub repository branch as a FileLocation, addressed by owner, repository
' name, branch and path, and does all reads and writes through Octokit. WriteBytes builds a commit
' by hand with the Git data API: it creates a blob, lays a tree over the head commit's tree,
' commits with the head as parent, then moves the branch reference. WriteText instead uses the
' contents API, choosing update or create by whether a sha is found for the file. Reads fetch the
' blob by that sha and decode it from base64. The public write and delete methods unwrap
' AggregateException before rethrowing.
Imports System.IO
Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Common.Language.DesignPatterns
Imports Sydadex.Sql
Imports LibGit2Sharp
Imports Octokit
Imports Sydadex.Common.CustomProtocols
<SDL("GITHUB LOCATION"), MarkAttribute(github)>
Public Class GitHubFileLocation

    Inherits FileLocation
    Implements IGitHubLocation

#Region "Is ReadOnly"

    ''' <summary>
    ''' Starts False and changes only in UpdateReadOnlyState, so IsReadOnly stays False until that
    ''' method has been called.
    ''' </summary>
    Dim _IsReadOnly As Boolean
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return _IsReadOnly
        End Get
    End Property

#End Region

#Region "Git properties"

    Public Property RepositoryName As String Implements IGitHubLocation.RepositoryName

    Public Property RepositoryOwner As String Implements IGitHubLocation.RepositoryOwner

    Public Property Branch As String Implements IGitHubLocation.Branch

    Public Property Path As String Implements IGitHubLocation.Path

    <NoSerialize>
    Public Overrides ReadOnly Property FileName As String
        Get
            Return Path.PathName()
        End Get
    End Property

#End Region

    <NoSerialize>
    Public Overrides ReadOnly Property Localizator() As String
        Get
            Return Me.GetUri().ToString()
        End Get
    End Property

    Public Property GitHub As GitHubDrive
        Get
            ' The getter always returns Nothing. The setter copies owner, name and branch from the
            ' drive, and assigning Nothing clears all three.
            Return Nothing
        End Get
        Set(value As GitHubDrive)
            RepositoryOwner = value?.RepositoryOwner
            RepositoryName = value?.RepositoryName
            Branch = value?.Branch
        End Set
    End Property

    Sub New()

    End Sub

    Sub New(parent As GitHubDirectoryLocation, absolutePath As String)

        Me.Initialize(parent, absolutePath)

    End Sub

    Sub New(ByVal path As String)

        Me.New(New GenericPathString(path))

    End Sub

    Sub New(ByVal path As GenericPathString)

        Me.Initialize(path)

    End Sub

    Public Overrides Sub WriteStream(stream As Stream)

        ' The entire stream is read into memory, and then the bytes are committed in a single
        ' write.
        Me.WriteBytes(stream.ReadAllBytes())

    End Sub

    Public Overrides Sub WriteBytes(content() As Byte)

        Try

            Me.WriteBytes(Me.Path, content)

        Catch ex As AggregateException

            ' Task failures reach this point wrapped in an AggregateException, so callers receive
            ' the exception from RelevantException instead of the wrapper.
            Throw ex.RelevantException()

        End Try
    End Sub

    Private Overloads Sub WriteBytes(path As String, bytes() As Byte)

        Dim client = Me.CreateClient()
        Dim sha = Me.TryGetLocationSha()
        Dim content As String = System.Convert.ToBase64String(bytes)
        Dim message As String
        ' The sha check only picks the "edited" or "created" commit message. The tree entry added
        ' below does not use this sha.
        If sha.IsNotNullOrEmpty Then
            message = Literals.EditedFileParameterBetweenAccents.Formato(path)
        Else
            message = Literals.CreatedFileParameterBetweenAccents.Formato(path)
        End If

        ' First, we create a new blob in the repository
        Dim newBlob = New NewBlob With {.Content = content, .Encoding = EncodingType.Base64}
        client.Git.Blob.Create(Me.RepositoryOwner, Me.RepositoryName, newBlob).SyncResult()

        ' With the newly created blob we can use the BlobSha to add the file to the repo
        Dim response = client.Connection.Post(Of BlobReference)(ApiUrls.Blobs(Me.RepositoryOwner, Me.RepositoryName), newBlob, Nothing, Nothing, TimeSpan.FromMinutes(3)).SyncResult().Body

        ' For example, a Branch of "main" gives "heads/main". The same reference name is used both
        ' to read the head and to move it at the end.
        Dim reference = String.Format("heads/{0}", Me.Branch).NoTranslate

        ' Get the heads ( Branch )
        Dim heads = client.Git.Reference.Get(Me.RepositoryOwner, Me.RepositoryName, reference).SyncResult()

        ' Get the head commit
        Dim headCommit = client.Git.Commit.Get(Me.RepositoryOwner, Me.RepositoryName, heads.Object.Sha).SyncResult()

        ' Create a new Tree, with current items in the branch
        Dim newTree = New NewTree With {.BaseTree = headCommit.Tree.Sha}

        ' The tree is based on the head commit's tree, so every other file in the branch is
        ' carried over and only the entry at path is added or replaced.
        newTree.AddItem(path, response)

        ' Create a tree with a given tree sha with the newly added blob added to
        ' the tree. The TreeSha ensures that only the file will be added to the tree
        Dim treeResponse = client.Git.Tree.Create(Me.RepositoryOwner, Me.RepositoryName, newTree).SyncResult()

        ' Then create a commit pointing to that tree and preventing in the tree
        ' any other than this one to be added.
        Dim newCommit = New NewCommit(message, treeResponse.Sha, heads.Object.Sha)

        ' The new commit has one parent, the head sha read above, so the reference update moves
        ' the branch forward from that head.
        Dim commit = client.Git.Commit.Create(Me.RepositoryOwner, Me.RepositoryName, newCommit).SyncResult()

        ' Update the reference with the new commit
        client.Git.Reference.Update(Me.RepositoryOwner, Me.RepositoryName, reference, New ReferenceUpdate(commit.Sha)).SyncResult()

    End Sub

    Public Overrides Sub WriteText(content As String)

        Try
            Me.WriteText(Me.Path, content)
        Catch ex As AggregateException

            Throw ex.RelevantException()

        End Try
    End Sub

    ''' <summary>
    ''' Returns the sha of the new content, which the public WriteText discards.
    ''' </summary>
    Private Overloads Function WriteText(path As String, content As String) As String

        Dim client = Me.CreateClient()
        Dim sha = Me.TryGetLocationSha()
        Dim fileCommitter As IRepositoryContentsClient = client.Repository.Content
        Dim changeSet As Task(Of RepositoryContentChangeSet)
        If sha.IsNotNullOrEmpty Then

            ' An update must carry the file's current sha. The final True tells Octokit to
            ' base64-encode the text itself.
            Dim updateRequest = New UpdateFileRequest(Literals.EditedFileParameterBetweenAccents.Formato(path), content, sha, Me.Branch, True)
            changeSet = fileCommitter.UpdateFile(Me.RepositoryOwner, Me.RepositoryName, path, updateRequest)

        Else

            Dim updateRequest = New CreateFileRequest(Literals.CreatedFileParameterBetweenAccents.Formato(path), content, Me.Branch, True)
            changeSet = fileCommitter.CreateFile(Me.RepositoryOwner, Me.RepositoryName, path, updateRequest)

        End If

        Dim res = changeSet.SyncResult()
        Return res.Content.Sha


    End Function

    Public Overrides Sub UpdateReadOnlyState()

        ' A file for which no sha is found counts as read-only.
        _IsReadOnly = Me.TryGetLocationSha().IsNullOrEmpty

    End Sub

    Public Overrides Function ReadStream() As Stream

        Dim bytes = ReadAllBytes()

        ' ReadAllBytes gives Nothing when no sha is found, and in that case no stream is created.
        If bytes IsNot Nothing Then
            Return New MemoryStream(bytes)
        Else
            Return Nothing
        End If

    End Function

    Public Overrides Function ReadAllBytes() As Byte()

        Dim text As Byte() = Nothing
        ' text is assigned inside the delegate passed to SessionInformation.Add, so the value
        ' returned is whatever that delegate has set by the time Add returns.
        SessionInformation.Add("Download from GIT: {0}".Formato(Me.Localizator),
            Sub()

                Dim cliente = Me.CreateClient
                Dim sha = Me.GetLocationSha(cliente)
                If Not sha.IsNullOrEmpty() Then

                    ' The Localizator is recorded in FilesReaded only when a sha was found and the
                    ' blob is about to be downloaded.
                    FilesReaded.Add(Me.Localizator)
                    Dim blob = cliente.Git.Blob.Get(Me.RepositoryOwner, Me.RepositoryName, sha).SyncResult
                    ' GitHub returns blob content as base64 split across lines, so the lines are
                    ' joined before decoding.
                    Dim lines As String = String.Join(String.Empty, blob.Content.Lines())
                    text = lines.DecodeBytesBase64()

                Else
                    text = Nothing
                End If
            End Sub)

        Return text
    End Function

    Public Overrides Sub Delete()

        Dim client = Me.CreateClient()
        Dim sha = Me.GetLocationSha(client)
        ' The commit message is built from FileName rather than the full Path used by the write
        ' methods.
        Dim message = Literals.DeletedFileParameterBetweenAccents.Formato(Me.FileName)
        Dim deleteRequest = New DeleteFileRequest(message, sha, Me.Branch)
        Try
            client.Repository.Content.DeleteFile(Me.RepositoryOwner, Me.RepositoryName, Me.Path, deleteRequest).Wait()

        Catch ex As AggregateException

            Throw ex.RelevantException()

        End Try
    End Sub

    Public Overrides Function Exists() As Boolean

        Return Me.CheckExists()

    End Function

    Public Overrides Function ParentDirectory() As IDirectoryLocation

        Return Me.DirectParentDirectory()

    End Function

End Class

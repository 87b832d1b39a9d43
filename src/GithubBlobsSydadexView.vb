' Lists the blobs of a GitHub repository, taken from a local bare mirror that is updated first.
' Each row holds a blob's size and its last commit, name and path. Output stops after Limit blobs,
' or at the first blob older than Since. The row constructor builds per-row instances that fall
' back to the parent's settings. Without UseMirror, GetBlobs throws.
Imports Sydadex.Sql
Imports Sydadex.Common

<NameAttribute("Github$Blobs")>
Public Class GithubBlobsSydadexView
    Inherits GithubSydadexView

    Public Property UseMirror As Boolean
    Public Property Limit As Integer = Integer.MaxValue
    Public Property Since As Date?
    Public Sub New()
        ' Nothing to do
    End Sub
    Public Sub New(ByVal parent As GithubBlobsSydadexView, ByVal row As DataRow)
        RepositoryOwner = row.GetValueIfExistsColumn("RepositoryOwner", parent.RepositoryOwner)
        RepositoryName = row.GetValueIfExistsColumn("RepositoryName", parent.RepositoryName)
        ' Read as a nullable so a missing column falls back to the parent's Limit, which always
        ' has a value.
        Limit = row.GetValueIfExistsColumn(Of Integer?)("Limit", parent.Limit).Value
        Since = row.GetValueIfExistsColumn(Of Date?)("Since", parent.Since)
        UseMirror = row.GetValueIfExistsColumn(Of Boolean)("UseMirror", parent.UseMirror)
    End Sub

    Public Overrides Function IndividualTable(ByVal context As ISharedContext) As DataTable
        Dim count As Integer = 0
        Dim repo = $"{RepositoryOwner}/{RepositoryName}"

        Dim lista = New List(Of Dictionary(Of String, Object))
        ' Fails with a cast error unless the context is an EngineContext; Take(Limit) is applied
        ' before the Since check.
        For Each blob In Me.GetBlobs(DirectCast(context, EngineContext)).Take(Limit)
            ' Exit For ends the whole loop at the first blob older than Since; blobs after it are
            ' not read, whatever their dates.
            If Since IsNot Nothing AndAlso blob.LastCommitDate < Since Then Exit For

            lista.Add(New Dictionary(Of String, Object) From {
             {"RepositoryOwner", RepositoryOwner},
             {"RepositoryName", RepositoryName},
             {"Blob", blob.Blob},
             {"Size", blob.Size},
             {"LastCommit", blob.LastCommit},
             {"LastCommitDate", blob.LastCommitDate},
             {"LastName", blob.LastName},
             {"LastPath", blob.LastPath}
           })
            count += 1
            ' Logs progress every 50 blobs, at 50, 100 and so on.
            If count Mod 50 = 0 Then context.Logger.WriteLine($"Leídos {count:N0} blobs de {repo} ({blob.LastCommitDate})")
        Next
        context.Logger.WriteLine($"Leídos {count:N0} blobs de {repo}")
        Return lista.ToDataTable(Nothing)
    End Function

    Private Function GetBlobs(ByVal context As EngineContext) As IEnumerable(Of CronodoroBlob)
        Dim repo = Repository()
        Dim blobs As IEnumerable(Of CronodoroBlob)
        If UseMirror Then
            blobs = repo.GetUpdatedBareRepository(context).AllRepositoryBlobs
        Else
            Throw New NotImplementedException("Esta vista solo se puede utilizar con la opción UseMirror=YES")
        End If
        Return blobs
    End Function
End Class

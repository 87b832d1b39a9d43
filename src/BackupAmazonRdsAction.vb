' Backs up every database on the engine's connection whose name matches Pattern, except
' "rdsadmin". Each database gets its own RDS backup action, which writes a .bak file into Bucket
' under a monthly folder. Each finished action is added to a SqlServerBackupInfo. That result is
' then saved as JSON and uploaded twice. BakDate sets both the file names and the month folder, so
' one run writes into a single folder.
Imports Amazon.S3
Imports Sydadex.Common
Imports Sydadex.Sql

<SDL("BACKUP AMAZON RDS")>
<Category("Sistema")>
Public Class BackupAmazonRdsAction
    Inherits EngineAction

    Property Pattern As String
    Property Bucket As String
    Public BakDate As Date = Date.Now

    Public Overrides Sub Invoke(engine As EngineContext)
        ' Only Bucket is checked up front, so a missing bucket fails before any backup starts.
        If Bucket Is Nothing Then Throw New NullReferenceException(NameOf(Bucket))

        Dim ds As IDataSource = engine.Connection
        ds.CheckConnection()

        Dim results As New SqlServerBackupInfo(ds)

        For Each db In DatabaseNames(ds)
            Dim action As New BackupAmazonRdsDatabaseAction() With {
                .DatabaseName = db,
                .BakLocation = $"s3://{Bucket}/{GetBackupPath(db)}"
            }
            action.Execute(engine)
            results.Backups.Add(action)
        Next

        SaveLog(results)
    End Sub

    Public Function GetBackupPath(dbName As String)
        Dim name As String = $"{dbName.ToValidFilenameWithDate(BakDate, "bak")}"
        Return $"{MonthlyPath}/{name}"
    End Function

    Private Sub SaveLog(info As SqlServerBackupInfo)
        Dim client As New AmazonClient
        Dim s3 = client.S3
        Dim file = TempDirectory.Combine($"BAK RDS\log {Date.Now.ToValidFilename}.txt")
        file.CreateDirectoryAndWriteText(info.JsonSerialize)
        ' The same temp file is uploaded under its dated name in the month folder and again as
        ' BAKS/LastLog.txt, which each run replaces.
        s3.PutObject(Bucket, $"{MonthlyPath}/{file.Name}", file)

        s3.PutObject(Bucket, $"{BasePath}/LastLog.txt", file)
    End Sub

    Private ReadOnly Property BasePath As String
        Get
            Return "BAKS"
        End Get
    End Property

    Friend ReadOnly Property MonthlyPath As String
        Get
            Return NoTranslate($"{BasePath}/AMAZON RDS {BakDate.ToYYYYMM}")
        End Get
    End Property

    Public Function DatabaseNames(ds As IDataSource) As IEnumerable(Of String)
        ' ToList fixes the list of names before the backup loop starts.
        Return ds.Databases.
            Where(Function(db) db.MatchWildCards(Pattern)).
            ExceptOne("rdsadmin").
            ToList
    End Function
End Class

'[SDL] =
' BACKUP AMAZON RDS
'   Pattern=[[Pattern]]
'   Bucket=[[Bucket]]

'    [BakDate=[[BakDate]]]
'[END]
'[PROPERTIES]
'    Pattern=Selección de bases
'    Bucket=Nombre del bucket
'    BakDate=Fecha del Backup
'/[PROPERTIES]

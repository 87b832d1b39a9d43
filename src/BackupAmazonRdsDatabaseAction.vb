' Starts a native SQL Server backup on Amazon RDS. It calls msdb.dbo.rds_backup_database with the
' database name and an S3 ARN built from BakLocation. It then polls rds_task_status with the
' returned task_id until the task stops being CREATED or IN_PROGRESS, logging new task_info lines
' as they appear. When Data is set, it runs ExecuteDataActions instead, and the row constructor
' builds one action per row.
Imports Sydadex.Common
Imports Sydadex.Sql

<SDL("BACKUP AMAZON RDS DATABASE")>
<Category("Sistema")>
Public Class BackupAmazonRdsDatabaseAction
    Inherits EngineAction
    Implements IHasDataProperty

    Property SourceConnection As IDataSource
    Property BakLocation As String
    Property DatabaseName As String

    Public Property Data As IQueryStatement Implements IHasDataProperty.Data

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A column present in the row overrides the value; a missing column falls back to the parent's
    ''' value.
    ''' </summary>
    Public Sub New(parent As BackupAmazonRdsDatabaseAction, row As DataRow)
        DatabaseName = row.GetValueIfExistsColumn("DatabaseName", parent.DatabaseName)
        BakLocation = row.GetValueIfExistsColumn("BakLocation", parent.BakLocation)
    End Sub

    Public Overrides Sub Invoke(engine As EngineContext)
        Dim ds As DatasourceSqlServer = SourceConnection.IfIsNull(engine.Connection).
            CloneWithoutDefaultDatabase

        If Data IsNot Nothing Then
            ' The new connection is set on the clone, so the caller's engine keeps its own
            ' connection.
            Dim localEngine = engine.Clone
            localEngine.Connection = ds
            Me.ExecuteDataActions(localEngine)
        Else
            Logger.WriteLine(String.Format(Language.Literals.StartsBackupOfColonParameter, DatabaseName))
            Logger.WriteLine($"{Language.Literals.TargetColon}  {Arn}")

            ' Single throws unless the procedure returns exactly one row; its task_id drives
            ' WaitTask.
            Dim bakId = ds.
                ExecuteQuery(SydadexSql).
                DataRows.
                Single.
                GetItem(Of Integer)("task_id")

            WaitTask(bakId, ds)
        End If
    End Sub

    Private ReadOnly Property Arn As String
        Get
            Dim loc As AmazonS3FileLocation = BakLocation.ToFileLocation
            Dim bucket As String = loc.Bucket.BucketName
            Dim key As String = loc.Key.TrimSlashes
            Return $"arn:aws:s3:::{bucket}/{key}".NoTranslate
        End Get
    End Property

    Public ReadOnly Property SydadexSql As String
        Get
            ' The overwrite flag is True, so a rerun to the same location replaces the existing
            ' file.
            Dim arguments = {
                GetParam("source_db_name", DatabaseName),
                GetParam("s3_arn_to_backup_to", Arn),
                GetParam("overwrite_S3_backup_file", True)
            }
            Return $"exec msdb.dbo.rds_backup_database {arguments.JoinComma};".
                NoTranslate
        End Get
    End Property

    Private Sub WaitTask(taskid As Integer, connection As IDataSource)
        Dim translatedTaskId = GetParam("task_id", taskid)
        Dim query As String = $"exec msdb.dbo.rds_task_status {translatedTaskId};".NoTranslate
        Dim lifecycle As String
        Dim state As String

        Dim lastCount As Integer = 0
        Do
            ' The sleep comes before each query, so even the first status read is delayed.
            CurrentProcess.Sleep(5)
            With connection.ExecuteQuery(query)
                lifecycle = .DataRows.Single.GetItem(Of String)("lifecycle")
                state = .DataRows.Single.GetItem(Of String)("task_info")
            End With

            For Each line In state.Lines.Skip(lastCount)
                Logger.WriteLine(line)
            Next

            lastCount = state.LinesCount
        Loop While lifecycle.IsIn("IN_PROGRESS", "CREATED")

        ' Only SUCCESS passes; any other final lifecycle raises an exception that quotes it.
        If lifecycle <> "SUCCESS" Then Throw New SydadexException($"{Language.Literals.TheBackupStatusIsNotAsExpected} ({lifecycle})")
        Logger.WriteSuccess($"{Language.Literals.DatabaseBackupCompletedSuccessfully} ({DatabaseName}).")
    End Sub

    Private Function GetParam(Of T)(name As String, value As T) As String
        Return $"@{name}={SydadexSerialize(value)}"
    End Function

    Public Overrides ReadOnly Property ShortDescription As String
        Get
            If Data IsNot Nothing Then
                Return "BACKUP RDS DATABASES".NoTranslate
            End If
            Return $"BACKUP RDS DATABASE: {DatabaseName}".NoTranslate
        End Get
    End Property


End Class

'[SDL] =
' BACKUP AMAZON RDS DATABASE
'    [SourceConnection=[[SourceConnection]]]
'    DatabaseName=[[DatabaseName]]
'    [BakLocation=[[BakLocation]]]
'[END]


'[PROPERTIES]
'    SourceConnection=Conexión de origen (por defecto la actual)
'    BakLocation=Localización del bak
'    DatabaseName=Nombre de la base de datos
'/[PROPERTIES]

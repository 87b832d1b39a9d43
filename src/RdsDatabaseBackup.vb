' Runs a native backup of a SQL Server database on Amazon RDS into S3. The constructor derives the
' .bak key and its S3 ARN from the owning action. ExecuteBackup starts the backup procedure and
' reads its task id, and WaitTask then polls the task status until it leaves the in-progress
' states.
Imports Sydadex.Common
Imports Sydadex.Sql

Public Class RdsDatabaseBackup
    Public Property DatabaseName As String
    Public Property BackupDate As Date = Date.Now
    Public Property Arn As String
    Public Property Path As String
    Private ReadOnly Action As BackupAmazonRdsAction

    Public Sub New(ByVal action As BackupAmazonRdsAction, ByVal dbName As String)
        Me.DatabaseName = dbName
        Me.Action = action
        Dim fn = $"{dbName.ToValidFilenameWithDate(action.BakDate, "bak")}"
        Me.Path = $"{action.MonthlyPath}/{fn}"
        ' The ARN has the form arn:aws:s3:::bucket/key, using the key built just above.
        Me.Arn = $"arn:aws:s3:::{action.Bucket}/{Path}".NoTranslate
    End Sub

    Function SydadexSql() As String
        Dim Params = {GetParam("source_db_name", DatabaseName),
                      GetParam("s3_arn_to_backup_to", Arn),
                      GetParam("overwrite_S3_backup_file", True)}
        Return $"exec msdb.dbo.rds_backup_database {Params.JoinComma};".NoTranslate
    End Function

    Public Sub ExecuteBackup()
        Dim dt As DataTable = Action.Connection.ExecuteQuery(SydadexSql)
        ' The backup procedure must return exactly one row, and its task_id drives the polling.
        Dim taskid As Integer = dt.DataRows.Single.GetItem(Of Integer)("task_id")
        WaitTask(taskid)
    End Sub

    Private Sub WaitTask(ByVal taskid As Integer)
        Dim ptaskid = GetParam("task_id", taskid)
        Dim sql = $"exec msdb.dbo.rds_task_status {ptaskid};".NoTranslate
        Dim linesRead As Integer = 0
        Dim status As String
        Dim info As String
        Do
            CurrentProcess.Sleep(5)
            Dim dt = Action.Connection.ExecuteQuery(sql)
            status = dt.DataRows.Single.GetItem(Of String)("lifecycle")
            info = dt.DataRows.Single.GetItem(Of String)("task_info")
            For Each line In info.Lines.Skip(linesRead)
                Action.Logger.WriteLine(line)
            Next
            linesRead = info.LinesCount
        Loop While status.IsIn("IN_PROGRESS", "CREATED")
        ' Any other final lifecycle value raises an exception that carries the status.
        If status <> "SUCCESS" Then Throw New SydadexException($"{Language.Literals.TheBackupStatusIsNotAsExpected} ({status})")
        Action.Logger.WriteSuccess($"{Language.Literals.DatabaseBackupCompletedSuccessfully} ({DatabaseName}).")
    End Sub

    Private Function GetParam(Of T)(ByVal name As String, ByVal value As T) As String
        Return $"@{name}={value.SydadexSerialize}"
    End Function
End Class

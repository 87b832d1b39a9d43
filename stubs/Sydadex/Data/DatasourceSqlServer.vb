' Stand-in for SQL Server on Amazon RDS: "Server=<folder>;Database=<name>", each database a file <folder>/<name>.mdf.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Amazon.S3
Imports Amazon.S3.Model

Namespace Sydadex.Common
    Public Interface IDataSource
        ReadOnly Property ConnectionString As String
        Function Databases() As IEnumerable(Of String)
        Sub CheckConnection()
        Function CloneWithoutDefaultDatabase() As IDataSource
        Function ExecuteQuery(sql As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As DataTable
    End Interface

    Public Class DatasourceSqlServer
        Implements IDataSource

        Private Class RdsTask
            Public Lifecycle As String = "CREATED"
            Public Info As String = ""
            Public Sub Log(line As String)
                Info = If(Info = "", line, Info & vbLf & line)
            End Sub
        End Class

        Private Shared ReadOnly Tasks As New Concurrent.ConcurrentDictionary(Of Integer, RdsTask)
        Private Shared LastTaskId As Integer
        Private Const Value = "(N?'(?:[^']|'')*'|[^,;\s]+)"

        Public ReadOnly Property ConnectionString As String Implements IDataSource.ConnectionString

        Public Sub New(Optional connectionString As String = Nothing)
            _ConnectionString = If(connectionString, Environment.GetEnvironmentVariable("SQLSERVER_CONNECTION"))
        End Sub

        Private ReadOnly Property Folder As String
            Get
                Dim server As Object = Nothing
                Return If(New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}.TryGetValue("Server", server), server, "")
            End Get
        End Property

        Public Function Databases() As IEnumerable(Of String) Implements IDataSource.Databases
            CheckConnection()
            Return {"rdsadmin"}.Concat(Directory.GetFiles(Folder, "*.mdf").Select(AddressOf Path.GetFileNameWithoutExtension).Order)
        End Function

        Public Sub CheckConnection() Implements IDataSource.CheckConnection
            If Not Directory.Exists(Folder) Then Throw New SydadexException($"Cannot open server '{Folder}'.")
        End Sub

        Public Function CloneWithoutDefaultDatabase() As IDataSource Implements IDataSource.CloneWithoutDefaultDatabase
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            builder.Remove("Database")
            Return New DatasourceSqlServer(builder.ConnectionString)
        End Function

        ''' <summary>
        ''' Understands rds_backup_database, rds_task_status and RESTORE DATABASE ... FROM DISK = ... WITH REPLACE.
        ''' </summary>
        Public Function ExecuteQuery(sql As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As DataTable Implements IDataSource.ExecuteQuery
            CheckConnection()
            Dim arg = Function(text As String) If(text.StartsWith("@"), CStr(parameters(text)), Regex.Replace(text, "^N?'(.*)'$", "$1", RegexOptions.Singleline).Replace("''", "'"))
            Dim exec = Regex.Match(sql, $"^\s*exec\s+msdb\.dbo\.(rds_backup_database|rds_task_status)((?:\s*,?\s*@\w+\s*=\s*{Value})+)\s*;?\s*$", RegexOptions.IgnoreCase)
            Dim args = Regex.Matches(exec.Groups(2).Value, $"@(\w+)\s*=\s*{Value}").ToDictionary(Function(a) a.Groups(1).Value.ToLower, Function(a) arg(a.Groups(2).Value))
            Dim table As New DataTable
            If Not exec.Success Then
                ' SQL Server restores the database from the backup file that DISK names; this stub
                ' only copies that file over <folder>/<name>.mdf, replacing any file already
                ' there.
                Dim restore = Regex.Match(sql, $"^\s*RESTORE\s+DATABASE\s+{Value}\s+FROM\s+DISK\s*=\s*{Value}\s+WITH\s+REPLACE\s*;?\s*$", RegexOptions.IgnoreCase)
                ' Any other statement is refused here, whereas SQL Server would run it.
                If Not restore.Success Then Throw New SydadexException($"Statement not supported by this server: {sql}")
                File.Copy(arg(restore.Groups(2).Value), Path.Combine(Folder, arg(restore.Groups(1).Value) & ".mdf"), True)
                Return table
            End If
            table.Columns.Add("task_id", GetType(Integer))
            If exec.Groups(1).Value.ToLower = "rds_backup_database" Then
                Dim id = Threading.Interlocked.Increment(LastTaskId)
                Tasks(id) = New RdsTask
                Dim file = Path.Combine(Folder, args("source_db_name") & ".mdf")
                Threading.Tasks.Task.Run(Sub() Backup(Tasks(id), file, args("source_db_name"), args("s3_arn_to_backup_to")))
                table.Rows.Add(id)
            Else
                ' rds_task_status here gives only task_id, lifecycle and task_info, while RDS also
                ' reports columns such as the task type, database name and percent complete.
                table.Columns.Add("lifecycle")
                table.Columns.Add("task_info")
                Dim task As RdsTask = Nothing
                If Tasks.TryGetValue(CInt(args("task_id")), task) Then table.Rows.Add(CInt(args("task_id")), task.Lifecycle, task.Info)
            End If
            Return table
        End Function

        Private Shared Sub Backup(task As RdsTask, file As String, database As String, arn As String)
            task.Lifecycle = "IN_PROGRESS"
            task.Log("Task execution has started.")
            Try
                If Not IO.File.Exists(file) Then Throw New SydadexException($"Database {database} does not exist.")
                Dim target = Regex.Match(arn, "^arn:aws:s3:::([^/]+)/(.+)$")
                ' RDS writes a native .bak backup to the bucket; this stub uploads the .mdf file
                ' itself, under the bucket and key taken from the ARN.
                Using s3 As New AmazonS3Client()
                    s3.PutObjectAsync(New PutObjectRequest With {.BucketName = target.Groups(1).Value, .Key = target.Groups(2).Value, .FilePath = file}).Wait()
                End Using
                task.Log($"{database}.bak: Write on S3 bucket completed ({arn}).")
                task.Lifecycle = "SUCCESS"
            Catch ex As Exception
                task.Log($"Aborted the task because of a task failure. {ex.GetBaseException.Message}")
                task.Lifecycle = "ERROR"
            End Try
        End Sub
    End Class
End Namespace

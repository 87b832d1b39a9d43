Imports System.IO
Imports Sydadex.Common

''' <summary>
''' Each test builds its own instance, so it gets a new bucket, temp folder and log. The
''' connection's Server is the temp folder, and each ".mdf" file holds its database name as text, so
''' a backup is checked by reading that text back.
''' </summary>
Public Class RdsTests
    Private ReadOnly S3 As S3Client = New AmazonClient().S3
    Private ReadOnly Log As New StringWriter
    ''' <summary>
    ''' The "N" format gives 32 hex digits without hyphens, keeping the bucket name to lowercase
    ''' letters, digits and one hyphen.
    ''' </summary>
    Private ReadOnly Bucket As String = $"rds-{Guid.NewGuid:N}"
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("rds").FullName
    Private ReadOnly Context As New EngineContext(Log) With {.Connection = New DatasourceSqlServer($"Server={Folder};Database=master")}

    ''' <summary>
    ''' The bucket is created synchronously with Wait, so it exists before any test body runs.
    ''' </summary>
    Public Sub New()
        S3.Client.PutBucketAsync(Bucket).Wait()
        For Each db In {"Sales", "Other"}
            File.WriteAllText(Path.Combine(Folder, db & ".mdf"), db)
        Next
    End Sub

    Private Function Run(name As String, ParamArray settings As String()) As Object
        Dim action = Example.Program.Create(name, settings)
        Example.Program.Run(action, Context)
        Return action
    End Function

    ''' <summary>
    ''' The CSV is always written to the same file name in Folder; the returned "Data=" setting
    ''' makes the action run once per data row.
    ''' </summary>
    Private Function Data(ParamArray lines As String()) As String
        File.WriteAllLines(Path.Combine(Folder, "data.csv"), lines)
        Return "Data=" & Path.Combine(Folder, "data.csv")
    End Function

    ''' <summary>
    ''' Only whole lines that match exactly are counted, which lets tests prove that a message was
    ''' logged exactly once.
    ''' </summary>
    Private Function Count(line As String) As Integer
        Return Log.ToString.Split(Environment.NewLine).Count(Function(l) l = line)
    End Function

    Private Function Read(key As String) As String
        Return Text.Encoding.UTF8.GetString(S3.GetObjectBytes(Bucket, key))
    End Function

    ''' <summary>
    ''' "*s*" matches Sales but not Other. The month folder comes from the year and month of
    ''' BakDate, and a BakDate without a time gives 00-00-00 in the file name.
    ''' </summary>
    <Fact> Public Sub BackupAmazonRdsBacksUpMatchingDatabasesAndWritesTheLog()
        Run("BACKUP AMAZON RDS", "Pattern=*s*", $"Bucket={Bucket}", "BakDate=2026-11-03")
        Dim month = "BAKS/AMAZON RDS 202611/"
        Dim keys = S3.ListObjects(Bucket, "").Keys
        ' Keys are read in listing order: the .bak sorts before the "log " file because "S"
        ' precedes "l", and LastLog.txt comes last.
        Assert.Equal({$"{month}Sales 2026-11-03 00-00-00.bak", "BAKS/LastLog.txt"}, {keys(0), keys(2)})
        Assert.StartsWith(month & "log ", keys(1))
        Assert.Equal("Sales", Read(keys(0)))
        Assert.Equal(Read(keys(1)), Read(keys(2)))
        Assert.Contains("""DatabaseName"": ""Sales""", Read(keys(2)))
    End Sub

    <Fact> Public Sub BackupAmazonRdsWithoutBucketIsRejectedBeforeAnyBackup()
        ' With no Bucket the run must fail before anything is written to the log.
        Assert.Throws(Of NullReferenceException)(Function() Run("BACKUP AMAZON RDS", "Pattern=*"))
        Assert.Equal("", Log.ToString)
    End Sub

    <Fact> Public Sub BackupAmazonRdsDatabaseUploadsTheDatabaseAndLogsEachTaskLineOnce()
        Run("BACKUP AMAZON RDS DATABASE", "DatabaseName=Sales", $"BakLocation=s3://{Bucket}/x/Sales.bak")
        Assert.Equal("Sales", Read("x/Sales.bak"))
        Assert.Equal(1, Count("Task execution has started."))
        ' The upload line names the object by its ARN, which is built from the bucket and key.
        Assert.Equal(1, Count($"Sales.bak: Write on S3 bucket completed (arn:aws:s3:::{Bucket}/x/Sales.bak)."))
    End Sub

    <Fact> Public Sub BackupAmazonRdsDatabaseWithDataBacksUpEachRowAndThrowsOnError()
        Dim source = Context.Connection
        ' The second row names a database with no file, so the run must end with an exception
        ' whose message ends in "(ERROR)".
        Dim ex = Assert.Throws(Of SydadexException)(Function() Run("BACKUP AMAZON RDS DATABASE", Data("DatabaseName,BakLocation", $"Sales,s3://{Bucket}/a.bak", $"Missing,s3://{Bucket}/b.bak")))
        Assert.EndsWith("(ERROR)", ex.Message)
        Assert.Equal({"a.bak"}, S3.ListObjects(Bucket, "").Keys)
        Assert.Equal(1, Count("Aborted the task because of a task failure. Database Missing does not exist."))
        ' Running per row must leave the context holding the same connection object afterwards.
        Assert.Same(source, Context.Connection)
    End Sub

    <Fact> Public Sub BackupAndRestoreWithDataRestoresEachRowIntoTheTarget()
        Dim target = Directory.CreateTempSubdirectory("rds").FullName
        Run("BACKUP AMAZON RDS DATABASE AND RESTORE TO LOCAL", $"TargetConnection=Server={target}",
            Data("SourceDatabaseName,TargetDatabaseName,BakLocation", $"Sales,Copy1,s3://{Bucket}/s.bak", $"Other,Copy2,s3://{Bucket}/o.bak"))
        ' Each row restores its source database under the target name in the separate target
        ' folder.
        Assert.Equal({"Sales", "Other"}, {"Copy1", "Copy2"}.Select(Function(db) File.ReadAllText(Path.Combine(target, db & ".mdf"))))
    End Sub

    <Theory>
    <InlineData("BakLocation")> <InlineData("SourceDatabaseName")> <InlineData("TargetDatabaseName")> <InlineData("TargetConnection")>
    Public Sub BackupAndRestoreRejectsEachMissingValueBeforeAnythingRuns(missing As String)
        ' Each case drops one of these four settings; the exception message must be exactly the
        ' missing name, and nothing may be logged.
        Dim settings = {$"BakLocation=s3://{Bucket}/s.bak", "SourceDatabaseName=Sales", "TargetDatabaseName=Copy", $"TargetConnection=Server={Folder}"}
        Dim ex = Assert.Throws(Of NullReferenceException)(Function() Run("BACKUP AMAZON RDS DATABASE AND RESTORE TO LOCAL", settings.Where(Function(s) Not s.StartsWith(missing & "=")).ToArray))
        Assert.Equal(missing, ex.Message)
        Assert.Equal("", Log.ToString)
    End Sub
End Class

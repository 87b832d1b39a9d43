Imports Sydadex.Common

''' <summary>
''' The data source and the backups of one BACKUP AMAZON RDS run, serialized to JSON for the log.
''' </summary>
Public Class SqlServerBackupInfo
    Public ReadOnly Property DataSource As IDataSource
    Public ReadOnly Property Backups As New List(Of BackupAmazonRdsDatabaseAction)

    Public Sub New(dataSource As IDataSource)
        Me.DataSource = dataSource
    End Sub
End Class

Imports Sydadex.Common
Imports Sydadex.Sql

<SDL("BACKUP AMAZON RDS DATABASE AND RESTORE TO LOCAL")>
<Category("Sistema")>
Public Class BackupAmazonRdsDatabaseAndRestoreLocalAction
    Inherits EngineAction
    Implements IHasDataProperty

    Public Property Data As IQueryStatement Implements IHasDataProperty.Data
    Property SourceConnection As IDataSource
    Property SourceDatabaseName As String
    Property BakLocation As String

    Property TargetConnection As IDataSource
    Property TargetDatabaseName As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Both connections are always taken from the parent. Only BakLocation and the two database
    ''' names can come from the row.
    ''' </summary>
    Public Sub New(parent As BackupAmazonRdsDatabaseAndRestoreLocalAction, row As DataRow)
        TargetConnection = parent.TargetConnection
        SourceConnection = parent.SourceConnection
        BakLocation = row.GetValueIfExistsColumn("BakLocation", parent.BakLocation)
        SourceDatabaseName = row.GetValueIfExistsColumn("SourceDatabaseName", parent.SourceDatabaseName)
        TargetDatabaseName = row.GetValueIfExistsColumn("TargetDatabaseName", parent.TargetDatabaseName)

    End Sub

    Public Overrides Sub Invoke(engine As EngineContext)
        ' With Data set, the work is done by one child action per row, and CreateActions yields
        ' nothing.
        If Data IsNot Nothing Then
            Me.ExecuteDataActions(engine)
        Else
            ' These checks cover only the single-database path. SourceConnection is not required
            ' because the backup action falls back to engine.Connection.
            NotExpectedException.AssertNotNullReference(BakLocation, NameOf(BakLocation))
            NotExpectedException.AssertNotNullReference(SourceDatabaseName, NameOf(SourceDatabaseName))
            NotExpectedException.AssertNotNullReference(TargetDatabaseName, NameOf(TargetDatabaseName))
            NotExpectedException.AssertNotNullReference(TargetConnection, NameOf(TargetConnection))

            SubActions.Execute(engine)
        End If
    End Sub

    Protected Overrides Iterator Function CreateActions() As IEnumerable(Of EngineAction)
        If Data Is Nothing Then
            ' The backup is yielded first because the restore reads the file at the same
            ' BakLocation, so the backup task must finish before the restore starts.
            Yield New BackupAmazonRdsDatabaseAction() With {
                .BakLocation = BakLocation,
                .DatabaseName = SourceDatabaseName,
                .SourceConnection = SourceConnection
            }
            Yield New RestoreDatabaseWithReplaceAction() With {
                .TargetConnection = TargetConnection,
                .DatabaseName = TargetDatabaseName,
                .BakLocation = BakLocation
            }
        End If
    End Function

End Class

'[SDL] =
' BACKUP AMAZON RDS DATABASE AND RESTORE TO LOCAL
'   SourceConnection=Conexión de origen (por defecto la actual)
'   [Data=[[Data]]]
'   BakLocation=[[BakLocation]]
'   SourceDatabaseName=[[SourceDatabaseName]]
' -->
'   TargetConnection=[[TargetConnection]]
'   TargetDatabaseName=[[TargetDatabaseName]]
'[END]

'[PROPERTIES]
'   SourceConnection=Conexión de origen (por defecto la actual)
'   Data=En vez de una sola base de datos, se recorren todas las que se recuperan de esta consulta. Data se ha de definir mediante el DATA-FROM, que debe recuperar SourceDatabaseName, BakLocation y TargetDatabaseName
'   BakLocation=Localización del bak
'   SourceDatabaseName=Nombre de la base de datos que origen a backupear
'   TargetDatabaseName=Nombre de la base de datos destino de la restauración
'/[PROPERTIES]

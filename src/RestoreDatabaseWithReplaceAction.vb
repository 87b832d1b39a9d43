Imports Sydadex.Common
Imports Sydadex.Sql

''' <summary>
''' Fetches the backup at BakLocation and restores it into TargetConnection as DatabaseName,
''' replacing a database of that name.
''' </summary>
Public Class RestoreDatabaseWithReplaceAction
    Inherits EngineAction

    Property TargetConnection As IDataSource
    Property DatabaseName As String
    Property BakLocation As String

    Public Overrides Sub Invoke(engine As EngineContext)
        Dim bakFile = IO.Path.Combine(IO.Path.GetTempPath(), $"{DatabaseName}.bak")
        IO.File.WriteAllBytes(bakFile, BakLocation.ToFileLocation.ReadAllBytes)
        Logger.WriteLine($"RESTORE DATABASE {DatabaseName} FROM {BakLocation}".NoTranslate)
        TargetConnection.ExecuteQuery("RESTORE DATABASE @DatabaseName FROM DISK = @BakFile WITH REPLACE;".NoTranslate,
            New Dictionary(Of String, Object) From {{"@DatabaseName", DatabaseName}, {"@BakFile", bakFile}})
        IO.File.Delete(bakFile)
    End Sub
End Class

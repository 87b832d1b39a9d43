Imports DralaZa
Imports Sydadex.Sql

Namespace Global.Sydadex.Common.TablesInfo
''' <summary>
''' Typed map of the audit database that exposes the audit.Releases and audit.Products tables as
''' typed column objects on top of SqlDatabase. Each table object is built with the database that
''' owns it, so the tables stay tied to that instance. The column types follow nullability:
''' Integer?, Date? and Boolean? columns admit NULL, while IdRelease, EmergencyStop and IsSydadexRTM
''' use non-nullable types.
''' </summary>
Public Class AuditDatabase
    Inherits SqlDatabase

    ''' <summary>
    ''' Creates the database without handing a data source to the base; use the other constructor to
    ''' bind one.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(connection As IDataSource)
        MyBase.New(connection)
    End Sub

    ''' <summary>
    ''' The property initializers run after the base constructor, so in either constructor both
    ''' tables receive a database that has already been initialized.
    ''' </summary>
    Public ReadOnly Property Releases As New ReleasesTable(Me)
    Public ReadOnly Property Products As New ProductsTable(Me)

#Region "Releases"

    ''' <summary>
    ''' The description holds the schema-qualified table name, and each column string below must
    ''' match a column of that table exactly.
    ''' </summary>
    <Description("audit.Releases")>
    Public Class ReleasesTable
        Inherits SqlTable

        Public Sub New(db As SqlDatabase)
            MyBase.New(db)
        End Sub

        Public ReadOnly Property IdRelease As New SqlColumn(Of Integer)("IdRelease")
        Public ReadOnly Property Name As New SqlColumn(Of String)("Name")
        Public ReadOnly Property Version As New SqlColumn(Of String)("Version")
        ''' <summary>
        ''' Nullable numeric parts of the version, kept beside the full Version text.
        ''' </summary>
        Public ReadOnly Property MajorVersion As New SqlColumn(Of Integer?)("MajorVersion")
        Public ReadOnly Property MinorVersion As New SqlColumn(Of Integer?)("MinorVersion")
        Public ReadOnly Property InitialVersion As New SqlColumn(Of String)("InitialVersion")
        ''' <summary>
        ''' The brackets let the keyword Date serve as the property name; the column itself is still
        ''' named Date.
        ''' </summary>
        Public ReadOnly Property [Date] As New SqlColumn(Of Date?)("Date")
        Public ReadOnly Property StartDate As New SqlColumn(Of Date?)("StartDate")
        Public ReadOnly Property EndDate As New SqlColumn(Of Date?)("EndDate")
        Public ReadOnly Property ExpirationDate As New SqlColumn(Of Date?)("ExpirationDate")
        Public ReadOnly Property ComputerName As New SqlColumn(Of String)("ComputerName")
        Public ReadOnly Property AmazonDirectory As New SqlColumn(Of String)("AmazonDirectory")
        Public ReadOnly Property ReleaseMode As New SqlColumn(Of String)("ReleaseMode")
        Public ReadOnly Property FileName As New SqlColumn(Of String)("FileName")
        Public ReadOnly Property Length As New SqlColumn(Of Integer?)("Length")
        Public ReadOnly Property Uri As New SqlColumn(Of String)("Uri")
        Public ReadOnly Property Hash As New SqlColumn(Of String)("Hash")
        Public ReadOnly Property SetupName As New SqlColumn(Of String)("SetupName")
        Public ReadOnly Property SetupUri As New SqlColumn(Of String)("SetupUri")
        Public ReadOnly Property IsInitialRelease As New SqlColumn(Of Boolean?)("IsInitialRelease")
        Public ReadOnly Property [Architecture32] As New SqlColumn(Of Boolean?)("Architecture32")
        Public ReadOnly Property ImmediateUpdate As New SqlColumn(Of Boolean?)("ImmediateUpdate")
        Public ReadOnly Property MachineWideMsi As New SqlColumn(Of Boolean?)("MachineWideMsi")
        Public ReadOnly Property IsTesting As New SqlColumn(Of Boolean?)("IsTesting")
        ''' <summary>
        ''' Unlike the other flags this column is non-nullable, so a read yields True or False and
        ''' never Nothing.
        ''' </summary>
        Public ReadOnly Property EmergencyStop As New SqlColumn(Of Boolean)("EmergencyStop")
        Public ReadOnly Property UpdateDate As New SqlColumn(Of Date?)("UpdateDate")

    End Class

#End Region

#Region "Products"

    ''' <summary>
    ''' Description holds the schema-qualified name audit.Products, used the same way as for
    ''' Releases.
    ''' </summary>
    <Description("audit.Products")>
    Public Class ProductsTable
        Inherits SqlTable

        Public Sub New(db As SqlDatabase)
            MyBase.New(db)
        End Sub

        Public ReadOnly Property ReleaseName As New SqlColumn(Of String)("ReleaseName")
        Public ReadOnly Property ReleaseMode As New SqlColumn(Of String)("ReleaseMode")
        ''' <summary>
        ''' A non-nullable Boolean, so every product row reads as True or False.
        ''' </summary>
        Public ReadOnly Property IsSydadexRTM As New SqlColumn(Of Boolean)("IsSydadexRTM")
        Public ReadOnly Property UpdateUrl As New SqlColumn(Of String)("UpdateUrl")
        Public ReadOnly Property Description As New SqlColumn(Of String)("Description")
        Public ReadOnly Property UpdateDate As New SqlColumn(Of Date?)("UpdateDate")

    End Class

#End Region

End Class
End Namespace

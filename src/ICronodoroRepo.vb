Imports Sydadex.Sql

''' <summary>
''' Repository record stored in the Github.Repositories table, holding identity, visibility flags,
''' labels and issues, with string properties limited to 100 characters unless overridden.
''' </summary>
<SDL("CRONODORO REPOSITORY"), TableName("Github", "Repositories"), MaxLength(100)>
Public Interface ICronodoroRepo
    ''' <summary>
    ''' FullName is the primary key, so no two stored repositories can share it.
    ''' </summary>
    <PrimaryKey> Property FullName As String
    Property Id As Long
    Property Name As String
    Property Owner As String
    Property ProjectName As String
    Property Url As String
    ''' <summary>
    ''' Overrides the interface-wide 100-character limit so longer descriptions fit.
    ''' </summary>
    <MaxLength(500)> Property Description As String
    Property IsPrivate As Boolean
    Property IsArchived As Boolean
    Property HasIssuesEnabled As Boolean
    Property HasWikiEnabled As Boolean
    Property Labels As List(Of CronodoroLabel)
    Property Issues As IEnumerable(Of CronodoroIssue)
    ReadOnly Property SizeKb As Long
    Property LastUpdateDate As Date?
End Interface

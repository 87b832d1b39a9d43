' Reads web or file content and repository folders and turns them into tables, downloads and
' directory listings. HtmlSydadexView expands its location with the context's replacements, reads
' the document as XHTML and turns it into a DataTable, optionally stamping a row code on every
' row. ExcelDisplay packs its DataTable into an xlsx workbook and embeds it as a base64 data link,
' together with a text summary of the rows and columns. GitHubDirectoryLocation maps a repository
' folder (owner, name, branch, path) onto the directory abstraction and lists it through Octokit,
' reusing one client through recursive calls. GitHubDrive only carries owner, name and branch,
' which the GitHub setter copies across.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports System.Text
Imports ClosedXML.Excel

<NameAttribute("Sydadex$Html")> Public Class HtmlSydadexView
    Inherits DataTableWithDataPropertySydadexView

    Public Property Location As String
    Public Property QueryString As String
    Public Property [Path] As String
    Public Property Columns As String

    Public Property RowCode As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each setting is taken from the row's column of the same name when that column exists,
    ''' otherwise from the original view, so one template can be specialised per row.
    ''' </summary>
    Public Sub New(original As HtmlSydadexView, row As DataRow)
        Location = row.GetValueIfExistsColumn("Location", original.Location)
        QueryString = row.GetValueIfExistsColumn("QueryString", original.QueryString)
        [Path] = row.GetValueIfExistsColumn("Path", original.Path)
        Columns = row.GetValueIfExistsColumn("Columns", original.Columns)
        RowCode = row.GetValueIfExistsColumn("RowCode", original.RowCode)
    End Sub

    ''' <summary>
    ''' Replacements are applied to Location before it becomes a locator. The CSS query is added
    ''' only when the locator is a UriLocation and QueryString is set. The text is logged, then read
    ''' and converted to XHTML.
    ''' </summary>
    Friend Function XmlDocument(engine As ISharedContext) As System.Xml.Linq.XDocument
        Dim logger = engine.Logger()
        Dim locator = Location.Replace(engine).ToFileLocation()
        Dim uriLocator = TryCast(locator, UriLocation)
        If Not uriLocator Is Nothing AndAlso Not QueryString Is Nothing Then
            uriLocator.Uri = uriLocator.Uri.AddCssQuery(QueryString.ApplyReplacements(engine))
        End If
        logger?.WriteLine(String.Format(Language.Literals.ReadingParameter, locator.Localizator))
        Return locator.ReadAllText.ToXHTML()
    End Function

    ''' <summary>
    ''' Builds the table's shape without reading anything. Example: Columns "a;b" gives the columns
    ''' derived from "a" and "b" plus "RowCode". RowCode is added even when RowCode is Nothing. The
    ''' names are not trimmed here, unlike in IndividualTable.
    ''' </summary>
    Public Function EmptyTable() As DataTable
        Dim result As New DataTable()
        Dim columnNames = Me.Columns.Split(";")
        For Each itemColumn In columnNames
            Dim name = JsonPath.GetColumnName(itemColumn)
            result.AddColumn(Of String)(name)
        Next
        result.AddColumn(Of String)("RowCode")
        Return result
    End Function

    Public Overrides Function IndividualTable(context As ISharedContext) As DataTable
        ' A null or empty Location fails here, before any read is tried.
        If Location.NullIfEmpty Is Nothing Then Throw New NullReferenceException(NameOf(Location))
        Dim xml = XmlDocument(context)
        Dim result As DataTable
        If [Path] Is Nothing Then
            ' With no Path the whole document is serialized into a single cell of a column named
            ' "json".
            result = xml.ToXml.ToSingleCellDataTable("json")
        Else
            ' Columns may be Nothing; the null-conditional chain then passes Nothing as the column
            ' list.
            result = xml.ToDataTable([Path], Me.Columns?.Split(";")?.TrimAllWhitespace())
        End If

        ' Every row gets the same RowCode value, so rows from different views can be told apart
        ' once they are combined.
        If Me.RowCode IsNot Nothing Then
            Dim rowColumn = result.AddColumn(Of String)("RowCode")
            For Each Itemrow In result.DataRows()
                Itemrow(rowColumn) = RowCode
            Next

        End If

        Return result
    End Function


End Class

<SDL("EXCEL DISPLAY")>
Public Class ExcelDisplay
    Inherits HtmlDisplay

    Public Sub New()
        ' Default name; only the text before its first dot is used for the download.
        Me.Name = "Sydadex AI.xlsx"
    End Sub

    Public Property Name As String

    Public Overrides Function GetContent() As XElement
        Dim result As New XElement("div")
        Dim button As New XElement("a")
        button.Add(New XElement("i", New XAttribute("class", "mdi mdi-file-excel"), ""))
        Dim link = result.AddElement(button)

        Dim contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        ' The workbook is built again on each call and embedded inline, so the page size grows
        ' with the table.
        Dim url As String = $"data:{contentType};base64,{Base64()}".NoTranslate()
        ' Example: Name "Report.v2.xlsx" splits to "Report", giving "Report.xlsx".
        Dim fileName = $"{Me.Name.Split(".").First}.xlsx"
        link.AddAttribute("href", url)
        link.AddAttribute("download", fileName)
        link.AddText(fileName)

        Dim sb As New StringBuilder()
        sb.AppendLine
        ' The summary counts come from the same DataTable that is pasted into the workbook.
        sb.AppendLine(String.Format(Language.Literals.IHavePreparedAnExcelWithParameterRowsAndParameterColumnsColon, Me.DataTable.DataRows.Count, Me.DataTable.DataColumns.Count))
        sb.AppendLine
        For Each column In Me.DataTable.DataColumns
            sb.AppendLine($"- {column.ColumnName}")
        Next
        result.AddElement(New XElement("pre")).AddText(sb.ToString)
        Return result
    End Function

    Public Function Base64() As String
        ' The Using block disposes the workbook once it has been serialized to base64.
        Using wb As New XLWorkbook()
            wb.PasteData(Me.DataTable)
            Return wb.ToBase64()
        End Using
    End Function

End Class


<SDL("GITHUB DIRECTORY LOCATION")>
Public Class GitHubDirectoryLocation
    Implements Common.IDirectoryLocation
    Implements IGitHubLocation

    Public Property RepositoryName As String Implements IGitHubLocation.RepositoryName
    Public Property RepositoryOwner As String Implements IGitHubLocation.RepositoryOwner
    Public Property Branch As String Implements IGitHubLocation.Branch

    Public Property [Path] As String Implements IGitHubLocation.Path
    Public ReadOnly Property Localizator As String Implements ILocator.Localizator
        Get
            ' The locator text is the folder's repository URI.
            Return Me.GetUri.ToString
        End Get
    End Property

    <NoSerialize> Public ReadOnly Property IsRoot As Boolean
        Get
            ' A Path that is Nothing, empty or only slashes counts as root; for example "/" trims
            ' to "" and so is root.
            Return ([Path]?.TrimEnd("/"c)).IsNullOrEmpty()
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns Nothing. Assigning a drive copies its owner, name and branch, and
    ''' assigning Nothing clears all three.
    ''' </summary>
    Public Property GitHub As GitHubDrive
        Get
            Return Nothing
        End Get
        Set(value As GitHubDrive)
            RepositoryOwner = value?.RepositoryOwner
            RepositoryName = value?.RepositoryName
            Branch = value?.Branch
        End Set
    End Property

    Public Sub New(parent As GitHubDirectoryLocation, absolutePath As String)
        ' Slashes are trimmed and one trailing "/" is added, so directory paths keep a consistent
        ' form.
        ExtensionesDeGitHubLocation.Initialize(Me, parent, absolutePath.TrimSlashes & "/")
    End Sub

    Public Sub New(pathString As GenericPathString)
        ExtensionesDeGitHubLocation.Initialize(Me, pathString)
    End Sub

    Public Sub New()

    End Sub

    Public ReadOnly Property DirectoryName As String Implements IDirectoryLocation.DirectoryName
        Get
            Return [Path].PathName
        End Get
    End Property

    Public Sub Create() Implements IDirectoryLocation.Create
    End Sub

    Public Sub Delete() Implements IDirectoryLocation.Delete
        ' With no entries nothing happens, with exactly one entry that entry is deleted, and with
        ' more an exception is thrown.
        Dim filesToDelete = Me.GetFilesTopDirectory()
        If Not filesToDelete.Count = 1 Then
            If filesToDelete.Count > 0 Then
                Throw New NotImplementedException
            End If
            Exit Sub
        End If
        filesToDelete.Single().Delete()
    End Sub

    Public Function ParentDirectory() As IDirectoryLocation Implements IDirectoryLocation.ParentDirectory
        ' The root has no parent, so Nothing is returned instead of walking above the repository.
        If IsRoot Then Return Nothing
        Return ExtensionesDeGitHubLocation.DirectParentDirectory(Me)
    End Function

    Public Function CombineFile(filePath As String) As FileLocation Implements IDirectoryLocation.CombineFile
        Dim trimPath = filePath.TrimFinalSlash
        ' The name is resolved against this folder's URI, and the decoded absolute path becomes
        ' the file's path.
        Return New GitHubFileLocation(Me, Me.GetUri.CombineUrl(trimPath).AbsolutePath.UrlDecode)
    End Function

    Public Function CombineDirectory(directoryPath As String) As IDirectoryLocation Implements IDirectoryLocation.CombineDirectory
        Dim trimPath = directoryPath.TrimSlashes
        Dim combined = GetUri.CombineUrl(trimPath)
        ' The new location's constructor adds the trailing slash back after the combined path is
        ' decoded.
        Return New GitHubDirectoryLocation(Me, combined.AbsolutePath.UrlDecode)
    End Function

    Public Function GetFiles(pattern As String, mode As IO.SearchOption) As IEnumerable(Of FileLocation) Implements IDirectoryLocation.GetFiles
        ' Folder entries are dropped and wildcards are matched on the bare name. The search mode
        ' decides whether nested folders are listed too.
        Return Me.GetFiles(mode).Where(
            Function(content) content.Type <> Octokit.ContentType.Dir AndAlso content.Name.MatchWildCards(pattern)).Select(
            Function(content) New GitHubFileLocation(Me, content.Path)).ToList()
    End Function

    Public Function GetDirectories() As IEnumerable(Of IDirectoryLocation) Implements IDirectoryLocation.GetDirectories
        Return Me.GetFiles(IO.SearchOption.TopDirectoryOnly).Where(Function(content) content.Type = Octokit.ContentType.Dir).Select(
            Function(content) New GitHubDirectoryLocation(Me, content.Path)).ToList()
    End Function

    Public Function GetAllPaths() As IEnumerable(Of String)
        ' Unlike GetFiles with a pattern, this keeps folder entries as well as files.
        Return Me.GetFiles(IO.SearchOption.AllDirectories).Select(Function(content) content.UsablePath)
    End Function

    Friend Function GetFiles(recursive As IO.SearchOption, Optional client As Octokit.GitHubClient = Nothing) As IEnumerable(Of Octokit.RepositoryContent)
        ' One client is created for the top call and passed down, so recursion does not create a
        ' new client for each folder.
        If client Is Nothing Then client = Me.CreateClient()
        Dim allContents As IReadOnlyList(Of Octokit.RepositoryContent)
        Dim trimmedPath As String = [Path]?.TrimEnd("/"c)
        Try
            ' An empty trimmed path lists the repository root through the overload that takes no
            ' path.
            If trimmedPath.IsNullOrEmpty() Then
                allContents = client.Repository.Content.GetAllContentsByRef(RepositoryOwner, RepositoryName, Branch).SyncResult()
            Else
                allContents = client.Repository.Content.GetAllContentsByRef(RepositoryOwner, RepositoryName, trimmedPath, Branch).SyncResult()
            End If
        Catch ex As AggregateException
            ' The error names the folder path, or "owner/name" when the path is empty, and wraps
            ' the underlying exception.
            Dim relevantPath = {trimmedPath.NullIfEmpty(), $"{RepositoryOwner}/{RepositoryName}"}.FirstNotNull()
            Throw New SydadexException(String.Format(Language.Literals.CouldNotAccessToParameter, relevantPath), ex.RelevantException(), False)
        End Try

        Dim result As New List(Of Octokit.RepositoryContent)()
        For Each content In allContents
            result.Add(content)
            ' The listing is depth-first: a folder's entry comes before its contents, which come
            ' before the next sibling.
            If content.Type = Octokit.ContentType.Dir AndAlso recursive = IO.SearchOption.AllDirectories Then
                Dim subDirectory = New GitHubDirectoryLocation(Me, content.Path)
                result.AddRange(subDirectory.GetFiles(IO.SearchOption.AllDirectories, client))
            End If
        Next
        Return result
    End Function

    Public Function Exists() As Boolean Implements IDirectoryLocation.Exists
        Return ExtensionesDeGitHubLocation.CheckExists(Me)
    End Function


End Class

''' <summary>
''' Holds only repository coordinates; it is applied through GitHubDirectoryLocation.GitHub.
''' </summary>
<SDL("GITHUB DRIVE")>
Public Class GitHubDrive

    Public Property RepositoryName As String
    Public Property RepositoryOwner As String
    Public Property Branch As String

End Class

Imports System.IO
Imports Sydadex.Sql

''' <summary>
''' Settings for the RELEASE MSI action: project file, company configuration and upgrade code.
''' </summary>
<SDL("RELEASE MSI")>
Friend Interface IReleaseMsiAction
    Property ProjectFile As FileInfo
    Property CompanyConfiguration As FileInfo
    Property UpgradeCode As String
End Interface

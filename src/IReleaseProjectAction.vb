Imports System.IO
Imports Sydadex.Common
Imports Sydadex.Sql

''' <summary>
''' Settings for the RELEASE PROJECT deploy action, covering the release name and title, the mode,
''' the NuGet feed and the project file, along with installer options such as architecture, upgrade
''' code, registry keys, banner and dialog images, document extensions and expiration.
''' </summary>
<SDL("RELEASE PROJECT"), Category("Deploy")>
Friend Interface IReleaseProjectAction
    Property ReleaseName As String
    Property ReleaseTitle As String
    Property ReleaseMode As ReleaseMode
    Property NugetFeed As String
    Property IsInitialRelease As Boolean
    Property ProjectFile As FileInfo
    Property Architecture32 As Boolean
    Property CompanyConfiguration As FileInfo
    Property MachineWideMsi As Boolean
    Property UpgradeCode As String
    ''' <summary>
    ''' A mutable list, so callers can add registry keys after the action is built.
    ''' </summary>
    Property Keys As List(Of WixRegistryKey)
    Property ImmediateUpdate As Boolean
    Property DocumentExtensions As IEnumerable(Of DocumentExtension)
    Property WixBannerImage As FileInfo
    Property WixDialogImage As FileInfo
    Property ExpirationMonths As Integer
    Property LocalPackagesDirectory As DirectoryInfo
End Interface

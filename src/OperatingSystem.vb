' Reports facts about the host: the .NET Framework version decoded from the registry release
' number, the Windows name, and a text summary combining them. It also compiles SCSS to CSS. It
' commits a log either to the project's GitHub repository or, failing that, to the Crono audit.
Imports Sydadex.Common
Imports Crono.Sql

Public Class OperatingSystem
    Implements IOperatingSystem

    Public ReadOnly Property NetFrameworkVersion As String Implements IOperatingSystem.NetFrameworkVersion
        Get
            Dim result As String
            Dim release = NetFrameworkRegistryKey.Release
            ' Thresholds are tested from highest to lowest, so the first match is the newest
            ' version reached. For example, 461814 fails 528040 and matches 461808, giving 4.7.2.
            ' Zero is treated as not detected, and any other value below 378389 is shown as
            ' unknown together with its number.
            Select Case release
                Case 0
                    result = Language.Literals.NotDetected
                Case >= 528040
                    result = "4.8 o superior"
                Case >= 461808
                    result = "4.7.2"
                Case >= 461308
                    result = "4.7.1"
                Case >= 460798
                    result = "4.7"
                Case >= 394802
                    result = "4.6.2"
                Case >= 394254
                    result = "4.6.1"
                Case >= 393295
                    result = "4.6"
                Case >= 379893
                    result = "4.5.2"
                Case >= 378675
                    result = "4.5.1"
                Case >= 378389
                    result = "4.5"
                Case Else
                    result = String.Format(Language.Literals.UnknownParenthesesReleaseParameter, release)
            End Select

            Return result
        End Get
    End Property

    Public ReadOnly Property IsCompatible As Boolean Implements IOperatingSystem.IsCompatible
        Get
            ' 394254 is the threshold reported as 4.6.1 above, so 4.6.1 or later counts as
            ' compatible.
            Return NetFrameworkRegistryKey.Release >= 394254
        End Get
    End Property

    Public ReadOnly Property SystemInfo As String Implements IOperatingSystem.SystemInfo
        Get

            Dim result As New Text.StringBuilder

            result.AppendLine("SYSTEM INFO".Underlined.AddCrLf)
            result.AppendLine(String.Format("DateTime: {0}", Date.Now.ToIsoFormatWithTime))
            result.AppendLine(String.Format("Username: {0}", System.Environment.UserName))
            result.AppendLine(String.Format("MachineName: {0}", System.Environment.MachineName))
            result.AppendLine(String.Format("ReleaseVersion: {0}", EntryAssembly.VersionDisplayString))
            result.AppendLine(String.Format("SO: {0}", FullName))
            result.AppendLine(String.Format(Language.Literals.FrameworkDotNetColonParameter, NetFrameworkVersion))

            Return result.ToString
        End Get
    End Property

    Public ReadOnly Property FullName As String Implements IOperatingSystem.FullName
        Get
            Dim result As String

            Dim nameString = System.Environment.OSVersion.ToString
            Dim productName = MicrosoftWindowsNTCurrentVersionRegistryKey.ProductName
            ' Without a registry product name, only the runtime OS version string is used;
            ' otherwise that string is appended in parentheses.
            If productName.IsNullOrEmpty Then
                result = nameString
            Else
                result = String.Format("{0} ({1})", productName, nameString)
            End If

            Return result
        End Get
    End Property

    Function ToCSS(scss As String) As String Implements IOperatingSystem.ToCSS
        Return scss.ToCss
    End Function

    Sub CommitLog(project As Common.ProjectConfig, log As LogYamlFile) Implements IOperatingSystem.CommitLog
        Dim token = CType(Config.GitHubToken, GitHubToken)
        Dim fullName = project.RemoteRepositoryFullName

        ' GitHub is used only with a configured token, a known remote repository name and access
        ' to that repository; if any of these is missing, the log goes to the audit instead.
        If token IsNot Nothing AndAlso fullName IsNot Nothing AndAlso token.HasAccessToRepository(fullName) Then
            Dim repo As New GithubRepository(fullName, token)
            repo.CommitLog(log)
        Else

            CronoAudit.TryCommitCronoAudit(log)
        End If
    End Sub

End Class

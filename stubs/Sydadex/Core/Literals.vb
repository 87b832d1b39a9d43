' Stands in for the engine's texts, languages and image catalogues.
Namespace Sydadex.Common.Language

    ''' <summary>The engine's texts (plain English); a module, so files that import the namespace use them unqualified.</summary>
    Public Module Literals
        Public Const All = "All"
        Public Const AllFemale = "All"
        Public Const AllRepetitions = "All repetitions"
        Public Const AllTheTeam = "All the team"
        Public Const AttachmentNotIncluded = "Attachment not included"
        Public Const AttachmentsNotIncluded = "Attachments not included"
        Public Const ClosedFemalePlural = "Closed"
        Public Const ConnectionWithGithubOAuthBetweenParentheses = "Connection with GitHub (OAuth)"
        Public Const CouldNotAccessToParameter = "Could not access {0}"
        Public Const CreatedFileParameterBetweenAccents = "Created file `{0}`"
        Public Const DatabaseBackupCompletedSuccessfully = "Database backup completed successfully"
        Public Const DeletedFileParameterBetweenAccents = "Deleted file `{0}`"
        Public Const EditedFileParameterBetweenAccents = "Edited file `{0}`"
        Public Const ExcelWorkbook = "Excel workbook"
        Public Const FrameworkDotNetColonParameter = "Framework .NET: {0}"
        Public Const GenerateAndSaveExcelWorkbook = "Generate and save Excel workbook"
        Public Const GettingCommitsOfParameterParenthesesWithOctokit = "Getting commits of {0} (with Octokit)"
        Public Const GettingIssuesOfParameterParenthesesWithOctokit = "Getting issues of {0} (with Octokit)"
        Public Const GettingParameterCommentsOfParameterParenthesesWithGraphQl = "Getting {0} comments of {1} (with GraphQL)"
        Public Const GettingRepositoryListParenthesesWithOctokit = "Getting repository list (with Octokit)"
        Public Const IHavePreparedAnExcelWithParameterRowsAndParameterColumnsColon = "I have prepared an Excel with {0} rows and {1} columns:"
        Public Const IncorrectNumberOfColumnsParameterWereExpected = "Incorrect number of columns: {0} were expected"
        Public Const Last30Days = "Last 30 days"
        Public Const Last60Days = "Last 60 days"
        Public Const NotDetected = "Not detected"
        Public Const ObtainedParameterIssues = "Obtained {0} issues"
        Public Const OnlyMe = "Only me"
        Public Const OnlyTheLast = "Only the last"
        Public Const OpenFemalePlural = "Open"
        Public Const PersonalAccessToken = "Personal access token"
        Public Const PreviousMonth = "Previous month"
        Public Const PreviousWeek = "Previous week"
        Public Const ReadedParameterCommitsOfParameter = "Read {0} commits of {1}"
        Public Const ReadingParameter = "Reading {0}"
        Public Const SetUpAMailServerToSendAttachments = "Set up a mail server to send attachments."
        Public Const SheetNotFoundColonParameter = "Sheet not found: {0}"
        Public Const StartsBackupOfColonParameter = "Starts backup of: {0}"
        Public Const TargetColon = "Target:"
        Public Const TheBackupStatusIsNotAsExpected = "The backup status is not as expected"
        Public Const ThisMonth = "This month"
        Public Const ThisWeek = "This week"
        Public Const Today = "Today"
        Public Const UnknownParenthesesReleaseParameter = "Unknown (release {0})"
        Public Const UrlNotRecognizedAsAwsS3ValidAddressParameterBetweenParentheses = "URL not recognized as a valid AWS S3 address ({0})"
        Public Const Yesterday = "Yesterday"
    End Module

End Namespace

Namespace Sydadex.Common

    Public Enum Languages
        <Code("en")> English
        <Code("es")> Spanish
    End Enum

    Public Enum Images16
        Calendar
        Day
        Week
        Month
    End Enum

    Public Enum Images32
        CircleIssue
        CircleIssueSolved
        Issues
    End Enum

End Namespace

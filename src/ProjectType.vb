Imports Sydadex.Common

''' <summary>
''' Kind of .NET project, labelled with fixed untranslated text; None is shown as three question
''' marks.
''' </summary>
Public Enum ProjectType
    <NonTranslatableDescription("???")> None
    <NonTranslatableDescription("Net Framework")> NetFramework
    <NonTranslatableDescription("Net Core")> NetCore
    <NonTranslatableDescription("Net Standard")> NetStandard
End Enum

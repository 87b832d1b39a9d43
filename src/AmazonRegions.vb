Imports Sydadex.Common

''' <summary>
''' AWS regions the project names, each described by its system name.
''' </summary>
Public Enum AmazonRegions
    <NonTranslatableDescription("us-east-1")> NorthVirginia
    <NonTranslatableDescription("us-east-1")> [Default] = NorthVirginia
End Enum

Imports Sydadex.Sql

<SDL("RegistryValue")>
Public Class WixRegistryValue
    Property Type As String
    Property Name As String
    ''' <summary>
    ''' Value is held as a string whatever Type says, with no conversion or checking here.
    ''' </summary>
    Property Value As String
End Class

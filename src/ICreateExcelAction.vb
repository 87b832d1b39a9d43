Imports System.IO
Imports Sydadex.Sql

''' <summary>
''' Settings for the CREATE EXCEL action: a file and output directory, plus inherited mail options.
''' </summary>
<SDL("CREATE EXCEL"), Category("Programación")>
Friend Interface ICreateExcelAction
    Inherits IExcelAction
    Property File As FileInfo
    Property OutputDirectory As DirectoryInfo
End Interface

Imports System.IO
Imports Sydadex.Sql

''' <summary>
''' Settings for the UPDATE EXCEL action: a target file plus inherited mail options.
''' </summary>
<SDL("UPDATE EXCEL"), Category("Programación")>
Friend Interface IUpdateExcelAction
	Inherits IExcelAction
	Property File As FileInfo
End Interface

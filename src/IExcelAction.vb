Imports Sydadex.Common
Imports Sydadex.Sql

''' <summary>
''' Mail options shared by Excel actions, where subject and content are expressions rather than
''' fixed strings and the recipients are plain address lists.
''' </summary>
Friend Interface IExcelAction
    Property SendMail As Boolean
    Property Subject As IExpression(Of String)
    Property ToAddresses As IEnumerable(Of String)
    Property CcAddreses As IEnumerable(Of String)
    Property BccAddreses As IEnumerable(Of String)
    Property Content As IExpression(Of String)
End Interface

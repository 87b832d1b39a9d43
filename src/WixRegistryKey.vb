' Registry key data with root, key, values and a fixed action, exposed as RegistryKey.
Imports Sydadex.Sql

<SDL("RegistryKey")>
Public Class WixRegistryKey
    Property Root As String
    Property Key As String

    Public ReadOnly Action As String = "createAndRemoveOnUninstall"

    Property Values As New List(Of WixRegistryValue)

End Class

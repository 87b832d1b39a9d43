' Reads the Version string from the current user's Crono registry key through the shared
' RegisterKey lookup.
Imports Microsoft.Win32

<Registry(RegistryHive.CurrentUser, "SOFTWARE\Crono")>
Public Class CurrentUserRegistryKey
    Inherits RegisterKey(Of CurrentUserRegistryKey)

    Public Shared ReadOnly Property Version As String
        Get
            Return GetValue()
        End Get
    End Property

End Class

' Reads the Windows product name from the local machine's Windows NT CurrentVersion key.
Imports Microsoft.Win32

<Registry(RegistryHive.LocalMachine, MicrosoftWindowsNTCurrentVersionRegistryKey.Key)>
Public Class MicrosoftWindowsNTCurrentVersionRegistryKey
    Inherits RegisterKey(Of MicrosoftWindowsNTCurrentVersionRegistryKey)

    ''' <summary>
    ''' A constant so that the class attribute can reference it.
    ''' </summary>
    Friend Const Key As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"

    Public Shared ReadOnly Property ProductName As String
        Get
            Return GetValue()
        End Get
    End Property

End Class

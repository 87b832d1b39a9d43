' Reads the numeric Release value of the .NET Framework 4 full-install key, which OperatingSystem
' maps to a version.
Imports Microsoft.Win32

<Registry(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")>
Public Class NetFrameworkRegistryKey
    Inherits RegisterKey(Of NetFrameworkRegistryKey)

    Public Shared ReadOnly Property Release As Integer
        Get
            Return GetValue()
        End Get
    End Property

End Class

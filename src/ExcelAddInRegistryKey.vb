' Reads and writes the LoadBehavior integer in Excel's per-user add-in registry entry, with
' RegisterKey deriving the value name from the property name.
Imports Microsoft.Win32

<Registry(RegistryHive.CurrentUser, "Software\Microsoft\Office\Excel\Addins\CronoExcelAddIn")>
Public Class ExcelAddInRegistryKey
    Inherits RegisterKey(Of ExcelAddInRegistryKey)

    Public Shared Property LoadBehavior As Integer
        Get
            Return GetValue()
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

End Class

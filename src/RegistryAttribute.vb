' Holds the hive and key path that RegisterKey reads from each derived class.
Imports Microsoft.Win32

Public Class RegistryAttribute
    Inherits Attribute

    Public ReadOnly Hive As RegistryHive

    Public ReadOnly Key As String

    Sub New(hive As RegistryHive, path As String)
        Me.Hive = hive
        Me.Key = path
    End Sub

End Class

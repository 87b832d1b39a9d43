' Shared base for classes that expose one registry key as static properties. T is the derived
' class, whose RegistryAttribute gives the hive and key path; these are read by reflection on each
' access and always opened in the 64-bit view. Getters and setters call GetValue and SetValue
' without a name, so CallerMemberName makes the property name the value name and the property's
' type drive conversion. Shared members such as Seed exist once per T.
Imports Microsoft.Win32
Imports Sydadex.Common
Imports Crono.Sql

Public MustInherit Class RegisterKey(Of T)
    Private Const View As RegistryView = RegistryView.Registry64

    Public Shared ReadOnly Property Seed As StringGuid = New StringGuid

    Private Shared Function OpenKey() As RegistryKey
        ' Opens read-only and returns Nothing when the key is missing; the subkey handle outlives
        ' the disposed base, and the caller must dispose it.
        Using base = OpenBase()
            Return base.OpenSubKey(Key)
        End Using
    End Function

    Private Shared Function OpenBase() As RegistryKey
        Return RegistryKey.OpenBaseKey(Hive, View)
    End Function

    Public Shared Sub CreateIfNotExists()
        If Not Exists Then
            Using base = OpenBase(), created = base.CreateSubKey(Key)
            End Using
        End If
    End Sub

    Private Shared ReadOnly Property RegistryAttribute As RegistryAttribute
        Get
            Return GetType(T).GetAttribute(Of RegistryAttribute)
        End Get
    End Property

    Private Shared ReadOnly Property Hive As RegistryHive
        Get
            Return RegistryAttribute.Hive
        End Get
    End Property

    Private Shared ReadOnly Property Key As String
        Get
            Return RegistryAttribute.Key
        End Get
    End Property

    Private Shared ReadOnly Property FullKey As String
        Get
            Dim result As String
            ' Used by Registry.SetValue, which needs the full path; hives other than LocalMachine
            ' and CurrentUser throw.
            If Hive = RegistryHive.LocalMachine Then
                result = String.Format("HKEY_LOCAL_MACHINE\{0}", Key)
            ElseIf Hive = RegistryHive.CurrentUser Then
                result = String.Format("HKEY_CURRENT_USER\{0}", Key)
            Else
                Throw New NotImplementedException
            End If

            Return result
        End Get
    End Property

    Public Shared ReadOnly Property Exists As Boolean
        Get
            ' Any failure while opening, such as denied access, reports the key as absent.
            Try
                Using result = OpenKey()
                    Return result IsNot Nothing
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Shared Sub Delete()
        Using base = OpenBase()
            base.DeleteSubKey(Key)
        End Using
    End Sub

    Public Shared Function GetStringValue(name As String) As String
        Dim result As String
        If Exists Then
            Using subkey = OpenKey()
                result = subkey?.GetValue(name)?.ToString
            End Using
        Else
            result = Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' From a getter, name is the property name, e.g. Version; a String property returns the raw
    ''' text, other types are parsed from it, and a missing key or value yields Nothing.
    ''' </summary>
    Protected Shared Function GetValue(<Runtime.CompilerServices.CallerMemberName> Optional name As String = Nothing) As Object
        Dim result As Object

        Dim fromKey = GetStringValue(name)
        Dim propertyType = GetType(T).GetPropertyByName(name).PropertyType

        If propertyType Is GetType(String) Then
            result = fromKey

        ElseIf propertyType Is GetType(IO.DirectoryInfo) Then
            result = fromKey.TryToDirectoryInfo(Nothing)

        ElseIf propertyType Is GetType(IO.FileInfo) Then
            result = fromKey.TryToFileInfo()

        Else
            result = fromKey.TrySydadexDeserializeOf(propertyType)
        End If

        Return result
    End Function

    Protected Shared Sub SetValue(value As Object, <Runtime.CompilerServices.CallerMemberName> Optional name As String = Nothing)

        Dim newValue As String
        ' Values are stored as strings: Nothing becomes empty, files and folders become their full
        ' path, and anything else becomes its serialized form.
        If value Is Nothing Then
            newValue = String.Empty
        ElseIf TypeOf value Is String Then
            newValue = value
        ElseIf TypeOf value Is System.IO.FileSystemInfo Then
            newValue = DirectCast(value, System.IO.FileSystemInfo).FullName
        Else
            newValue = SydadexSerialize(value).EmptyIfNull
        End If
        Const Kind = RegistryValueKind.String
        ' Registry.SetValue writes in the process's default view and creates the key if needed.
        ' The read-back through the 64-bit view catches a write that landed elsewhere, as from a
        ' 32-bit process, and then writes again.
        Registry.SetValue(FullKey, name, newValue, Kind)

        Dim oldValue = GetStringValue(name)

        ' VB string comparison treats Nothing as equal to an empty string, so a missing value is
        ' not rewritten when an empty one is stored.
        If oldValue <> newValue Then
            ' The key is opened writable in the 64-bit view, and created there when missing.
            Using base = OpenBase(), subkey = base.CreateSubKey(Key)
                subkey.SetValue(name, newValue)
            End Using
        End If

        Seed.Change()
    End Sub

End Class

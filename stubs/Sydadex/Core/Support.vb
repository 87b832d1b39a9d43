' Stands in for the engine's exceptions, scalar serialization, reflection helpers, process facts and small value types.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Sydadex.Common

    Public Class SydadexException : Inherits Exception
        ''' <summary>False when the message is for the user and not an unexpected failure.</summary>
        Public ReadOnly Property IsUnexpected As Boolean = True
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception, isUnexpected As Boolean)
            MyBase.New(message, inner)
            Me.IsUnexpected = isUnexpected
        End Sub
    End Class

    Public Class NotExpectedException : Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Shared Sub Assert(condition As Boolean, message As String)
            If Not condition Then Throw New NotExpectedException(message)
        End Sub
        Public Shared Sub AssertIsNotNull(value As Object, message As String)
            Assert(value IsNot Nothing, message)
        End Sub
        Public Shared Sub AssertNotNullReference(value As Object, name As String)
            If value Is Nothing Then Throw New NullReferenceException(name)
        End Sub
    End Class

    ''' <summary>Holds one item that a serializer builds from SDL text.</summary>
    Public MustInherit Class CustomSerializer(Of T)
        Public Sub New(item As T)
            Me.Item = item
        End Sub
        Public Overridable Property Item As T
        Public MustOverride Function Serialize() As String
    End Class

    Public Interface IDeserializer
        Function Deserialize() As Object
    End Interface

    Public Interface IFileSystemSerializer
        Property BaseDirectory As GenericPathString
    End Interface

    Public Module Serialization

        ''' <summary>A scalar as SDL/SQL text: 'text' (quotes doubled), 1/0, invariant numbers, ISO dates, NULL.</summary>
        Public Function SydadexSerialize(value As Object) As String
            Select Case True
                Case value Is Nothing, TypeOf value Is DBNull
                    Return "NULL"
                Case TypeOf value Is Boolean
                    Return If(CBool(value), "1", "0")
                Case TypeOf value Is Date
                    Return $"'{CDate(value).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)}'"
                Case Not TypeOf value Is [Enum] AndAlso Type.GetTypeCode(value.GetType) >= TypeCode.SByte AndAlso Type.GetTypeCode(value.GetType) <= TypeCode.Decimal
                    Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
                Case Else
                    Return $"'{value.ToString.Replace("'", "''")}'"
            End Select
        End Function

        ''' <summary>The value of type that SydadexSerialize wrote as text; Nothing for Nothing, NULL or text that does not convert.</summary>
        <Extension>
        Public Function TrySydadexDeserializeOf(text As String, type As Type) As Object
            If text Is Nothing OrElse text = "NULL" Then Return Nothing
            Dim plain = If(text.Length > 1 AndAlso text.StartsWith("'") AndAlso text.EndsWith("'"), text.Substring(1, text.Length - 2).Replace("''", "'"), text)
            Dim target = If(Nullable.GetUnderlyingType(type), type)
            Try
                If target Is GetType(Boolean) AndAlso (plain = "1" OrElse plain = "0") Then Return plain = "1"
                If target.IsEnum Then Return [Enum].Parse(target, plain, True)
                Return Convert.ChangeType(plain, target, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Return Nothing
            End Try
        End Function

        ''' <summary>The stand-in holds no key, so it decodes nothing.</summary>
        <Extension>
        Public Function Decrypt(text As String, key As String) As String
            Return Nothing
        End Function

        ''' <summary>The text with each [[Name]] replaced by the context's variable of that name.</summary>
        <Extension>
        Public Function Replace(text As String, context As Sql.ISharedContext) As String
            If text Is Nothing OrElse context Is Nothing Then Return text
            Return System.Text.RegularExpressions.Regex.Replace(text, "\[\[(\w+)\]\]", Function(m) If(context.Variables.ContainsKey(m.Groups(1).Value), context.Variables(m.Groups(1).Value), m.Value))
        End Function

        <Extension>
        Public Function ApplyReplacements(text As String, context As Sql.ISharedContext) As String
            Return text.Replace(context)
        End Function

    End Module

    Public Module ReflectionExtensions

        <Extension>
        Public Function GetAttribute(Of T As Attribute)(member As MemberInfo) As T
            Return member.GetCustomAttribute(Of T)(True)
        End Function

        <Extension>
        Public Function GetPropertyByName(type As Type, name As String) As PropertyInfo
            Return type.GetProperty(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        End Function

        ''' <summary>The loaded concrete type deriving from baseType whose MarkAttribute carries mark.</summary>
        <Extension>
        Public Function ConcreteTypeWithMark(baseType As Type, mark As Object) As Type
            Return Statics.ConcreteTypes(baseType).Single(Function(t) Equals(t.GetAttribute(Of MarkAttribute)?.Mark, mark))
        End Function

        <Extension>
        Public Function Create(type As Type, ParamArray args As Object()) As Object
            Return Activator.CreateInstance(type, args)
        End Function

        <Extension>
        Public Function [Get](prop As PropertyInfo, instance As Object) As Object
            Return prop.GetValue(instance)
        End Function

        Private Function FieldOf(value As [Enum]) As FieldInfo
            Return value.GetType.GetField(value.ToString)
        End Function

        ''' <summary>The text of the member's Description or NonTranslatableDescription.</summary>
        <Extension>
        Public Function DescriptionAttribute(value As [Enum]) As String
            Dim field = FieldOf(value)
            Return If(field.GetAttribute(Of Description)?.Text, field.GetAttribute(Of NonTranslatableDescriptionAttribute)?.Text)
        End Function

        <Extension>
        Public Function CodeAttribute(value As Languages) As String
            Return FieldOf(value).GetAttribute(Of Code).Value
        End Function

    End Module

    Public Module CurrentProcess
        Public Sub Sleep(seconds As Integer)
            Threading.Thread.Sleep(seconds * 1000)
        End Sub
    End Module

    Public Module CurrentDomain
        ''' <summary>True inside a test run (a test host or test framework is loaded).</summary>
        Public ReadOnly Property IsTesting As Boolean
            Get
                Return AppDomain.CurrentDomain.GetAssemblies().Any(Function(a) a.GetName.Name.StartsWith("xunit", StringComparison.OrdinalIgnoreCase) OrElse a.GetName.Name.StartsWith("testhost", StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Module

    Public Module Device
        Public ReadOnly Property ComputerName As String
            Get
                Return Environment.MachineName
            End Get
        End Property
    End Module

    Public Module EntryAssembly
        Public ReadOnly Property VersionDisplayString As String
            Get
                Return Assembly.GetEntryAssembly()?.GetName.Version?.ToString
            End Get
        End Property
    End Module

    ''' <summary>A GUID text that changes on demand.</summary>
    Public Class StringGuid
        Public Property Value As String = Guid.NewGuid.ToString
        Public Sub Change()
            Value = Guid.NewGuid.ToString
        End Sub
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    ''' <summary>A dictionary with case-insensitive text keys.</summary>
    Public Class StringDictionary(Of T) : Inherits Dictionary(Of String, T)
        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    ''' <summary>A log kept as a YAML file: one "key: value" line per entry.</summary>
    Public Class LogYamlFile
        Public Property FileName As String
        Public ReadOnly Property Values As New Dictionary(Of String, Object)
        Public Function ToYaml() As String
            Return String.Concat(Values.Select(Function(kv) $"{kv.Key}: {If(TypeOf kv.Value Is Date, CDate(kv.Value).ToString("o"), kv.Value)}{vbLf}"))
        End Function
    End Class

    Public Class CronoAudit
        ''' <summary>Writes the log to the local audit folder (AUDIT_DIR, else "audit" in the temp folder); never throws.</summary>
        Public Shared Function TryCommitCronoAudit(log As LogYamlFile) As Boolean
            Try
                Dim folder = If(Environment.GetEnvironmentVariable("AUDIT_DIR"), IO.Path.Combine(IO.Path.GetTempPath, "audit"))
                IO.Directory.CreateDirectory(folder)
                IO.File.WriteAllText(IO.Path.Combine(folder, log.FileName), log.ToYaml)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

End Namespace

Namespace Sydadex

    ''' <summary>The web site folder a web environment initializer acts on.</summary>
    Public Class WebEnvironment
        Public Property Directory As IO.DirectoryInfo
    End Class

End Namespace

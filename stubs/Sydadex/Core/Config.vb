' Stands in for the engine's configuration and the services it finds in the loaded assemblies.
Imports System.Net.Mail
Imports System.Reflection

Namespace Sydadex.Common

    Public Interface IGitHubToken
        ReadOnly Property Token As String
    End Interface

    Public Class MailAccount
        Public Property FromAddress As String
        Public Property DisplayName As String
    End Class

    Public Class ProjectConfig
        ''' <summary>"owner/name" of the project's remote repository.</summary>
        Public Property RemoteRepositoryFullName As String
    End Class

    Public Class Config

        Private Shared _GitHubToken As IGitHubToken

        ''' <summary>When not set, made from GITHUB_TOKEN with the loaded type that implements IGitHubToken through New(String).</summary>
        Public Shared Property GitHubToken As IGitHubToken
            Get
                If _GitHubToken IsNot Nothing Then Return _GitHubToken
                Dim type = Statics.ConcreteTypes(GetType(IGitHubToken)).FirstOrDefault(Function(t) t.GetConstructor({GetType(String)}) IsNot Nothing)
                Return If(type Is Nothing, Nothing, DirectCast(Activator.CreateInstance(type, Environment.GetEnvironmentVariable("GITHUB_TOKEN")), IGitHubToken))
            End Get
            Set(value As IGitHubToken)
                _GitHubToken = value
            End Set
        End Property

        Public Shared ReadOnly Property MailAccount As MailAccount
            Get
                Return New MailAccount With {.FromAddress = Environment.GetEnvironmentVariable("MAIL_FROM_ADDRESS"), .DisplayName = Environment.GetEnvironmentVariable("MAIL_DISPLAY_NAME")}
            End Get
        End Property

    End Class

    ''' <summary>Marks a service class that Statics may create.</summary>
    Public Interface IStatic
    End Interface

    Public Interface ITranslate
        Function TranslateText(text As String, targetLanguage As Languages, sourceLanguage As Languages) As String
    End Interface

    Public Interface IMarkdownConverter
        Function MarkDownTransform(markdownText As String, uriResolver As Func(Of String, String)) As String
    End Interface

    Public Interface IOperatingSystem
        ReadOnly Property NetFrameworkVersion As String
        ReadOnly Property IsCompatible As Boolean
        ReadOnly Property SystemInfo As String
        ReadOnly Property FullName As String
        Function ToCSS(scss As String) As String
        Sub CommitLog(project As ProjectConfig, log As LogYamlFile)
    End Interface

    Public Interface ISystemMail
        Sub SendEmail(message As MailMessage, Optional key As IAmazonKey = Nothing)
        Sub TrySendMessageCrono(subject As String, body As String, Optional ex As Exception = Nothing)
    End Interface

    Public Interface IAmazonKey
        Property UseAnonymousAccess As Boolean
        Property Name As String
        Property AccessKey As String
        Property SecretKey As String
    End Interface

    Public Interface IAmazonProfile
        Property Name As String
        Property Region As String
    End Interface

    Public Enum AccessType
        Hidden
        Visible
    End Enum

    Public Interface IAmazonS3Bucket
        Property BucketName As String
        Property Region As String
        Function FilePermission(key As String) As AccessType
        Function CreateFileLocation(path As String) As FileLocation
        Function CreateDirectoryLocation(path As String) As IDirectoryLocation
    End Interface

    Public Interface IGitHubLocation
        Property RepositoryName As String
        Property RepositoryOwner As String
        Property Branch As String
        Property Path As String
    End Interface

    Public Interface IAnalysisFlavor
    End Interface

    ''' <summary>The services, each an instance of the loaded class that implements its interface.</summary>
    Public Class Statics

        Private Shared ReadOnly Instances As New Concurrent.ConcurrentDictionary(Of Type, Object)
        Private Shared ReadOnly FoundTypes As New Concurrent.ConcurrentDictionary(Of Type, IEnumerable(Of Type))

        Public Shared Function [Get](Of T)() As T
            Return DirectCast(Instances.GetOrAdd(GetType(T), Function(i) Activator.CreateInstance(ConcreteTypes(i).First(Function(c) c.GetConstructor(Type.EmptyTypes) IsNot Nothing))), T)
        End Function

        Public Shared ReadOnly Property Translate As ITranslate
            Get
                Return [Get](Of ITranslate)()
            End Get
        End Property

        Public Shared ReadOnly Property MarkdownConverter As IMarkdownConverter
            Get
                Return [Get](Of IMarkdownConverter)()
            End Get
        End Property

        Public Shared ReadOnly Property OperatingSystem As IOperatingSystem
            Get
                Return [Get](Of IOperatingSystem)()
            End Get
        End Property

        Public Shared ReadOnly Property SystemMail As ISystemMail
            Get
                Return [Get](Of ISystemMail)()
            End Get
        End Property

        ''' <summary>The plug-ins beside the program (the assemblies that reference the engine), loaded once as the engine loads them.</summary>
        Shared Sub New()
            Dim engine = GetType(Statics).Assembly.GetName.Name
            For Each file In IO.Directory.GetFiles(AppContext.BaseDirectory, "*.dll")
                Try
                    Using pe As New PortableExecutable.PEReader(IO.File.OpenRead(file))
                        If Not pe.HasMetadata Then Continue For
                        Dim md = Metadata.PEReaderExtensions.GetMetadataReader(pe)
                        If Not md.AssemblyReferences.Any(Function(r) md.GetString(md.GetAssemblyReference(r).Name) = engine) Then Continue For
                    End Using
                    Assembly.Load(AssemblyName.GetAssemblyName(file))
                Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is IO.FileLoadException
                    ' A file that is no .NET assembly, or one the program cannot load, is skipped.
                End Try
            Next
        End Sub

        ''' <summary>Non-abstract classes that implement or inherit baseType, in the loaded assemblies and the plug-ins beside the program.</summary>
        Public Shared Function ConcreteTypes(baseType As Type) As IEnumerable(Of Type)
            Dim found As IEnumerable(Of Type) = Nothing
            If FoundTypes.TryGetValue(baseType, found) Then Return found
            found = AppDomain.CurrentDomain.GetAssemblies().SelectMany(Function(a) LoadableTypes(a)).
                Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso baseType.IsAssignableFrom(t)).ToList
            ' Kept once something is found; an empty answer is asked again, as more assemblies may load.
            If found.Any Then FoundTypes(baseType) = found
            Return found
        End Function

        Private Shared Function LoadableTypes(a As Assembly) As IEnumerable(Of Type)
            Try
                Return a.GetTypes()
            Catch ex As ReflectionTypeLoadException
                Return ex.Types.Where(Function(t) t IsNot Nothing)
            End Try
        End Function

    End Class

End Namespace

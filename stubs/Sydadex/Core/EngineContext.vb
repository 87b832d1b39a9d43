' Stands in for the engine's run context and its log.
Imports System.IO
Imports Sydadex.Sql

Namespace Sydadex.Common

    Public Class EngineContext : Implements ISharedContext

        Public Sub New(Optional log As TextWriter = Nothing)
            Logger = New EngineLogger(If(log, Console.Out))
        End Sub

        Public ReadOnly Property Logger As EngineLogger Implements ISharedContext.Logger
        Public ReadOnly Property Variables As IDictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) Implements ISharedContext.Variables

        ''' <summary>The current connection, for commands that work on a database.</summary>
        Public Property Connection As IDataSource

        ''' <summary>A copy whose connection can be changed without touching this one (the log and variables are shared).</summary>
        Public Function Clone() As EngineContext
            Return DirectCast(MemberwiseClone(), EngineContext)
        End Function

    End Class

    Public Class EngineLogger
        Public ReadOnly Property Writer As TextWriter
        Public Sub New(writer As TextWriter)
            Me.Writer = writer
        End Sub
        Public Sub WriteLine(text As String)
            Writer.WriteLine(text)
        End Sub
        Public Sub WriteLine(format As String, ParamArray args As Object())
            Writer.WriteLine(String.Format(format, args))
        End Sub
        Public Sub WriteLine(message As ContentLogMessage)
            Writer.WriteLine(message.Message)
            Writer.WriteLine(message.Content?.ToString)
        End Sub
        Public Sub WriteSuccess(text As String)
            Writer.WriteLine($"OK: {text}")
        End Sub
    End Class

    ''' <summary>A log line with the content it refers to.</summary>
    Public Class ContentLogMessage
        Public ReadOnly Property Message As String
        Public ReadOnly Property Content As Object
        Public Property Source As Object
        Public Sub New(message As String, content As Object)
            Me.Message = message
            Me.Content = content
        End Sub
    End Class

End Namespace

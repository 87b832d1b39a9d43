' Stands in for the engine's helpers on sequences, exceptions, types, mail addresses and SCSS (through sassc).
Imports System.Diagnostics
Imports System.Globalization
Imports System.Net.Mail
Imports System.Runtime.CompilerServices

Namespace Sydadex.Common

    Public Module EngineExtensions

        <Extension>
        Public Function ExceptOne(Of T)(items As IEnumerable(Of T), item As T) As IEnumerable(Of T)
            Return items.Where(Function(i) Not Equals(i, item))
        End Function

        ''' <summary>The items as a list of T (each cast).</summary>
        <Extension>
        Public Function ToList(Of T)(items As IEnumerable) As List(Of T)
            Return items.Cast(Of T).ToList
        End Function

        ''' <summary>The messages of the exception and its inner exceptions, one a line.</summary>
        <Extension>
        Public Function FullMessage(ex As Exception) As String
            Dim lines As New List(Of String)
            While ex IsNot Nothing
                lines.Add($"{ex.GetType.Name}: {ex.Message}")
                ex = ex.InnerException
            End While
            Return String.Join(Environment.NewLine, lines)
        End Function

        ''' <summary>The first exception inside the aggregate that is not itself an aggregate.</summary>
        <Extension>
        Public Function RelevantException(ex As AggregateException) As Exception
            Return ex.Flatten.InnerExceptions.FirstOrDefault
        End Function

        ''' <summary>The text converted to the type (Nothing for Nothing).</summary>
        <Extension>
        Public Function CreateFrom(type As Type, text As String, provider As IFormatProvider) As Object
            If text Is Nothing Then Return Nothing
            Dim target = If(Nullable.GetUnderlyingType(type), type)
            If target.IsEnum Then Return [Enum].Parse(target, text, True)
            Return Convert.ChangeType(text, target, If(provider, CultureInfo.InvariantCulture))
        End Function

        <Extension>
        Public Function ToMailAddress(text As String, displayName As String) As MailAddress
            Return If(text Is Nothing, Nothing, New MailAddress(text, displayName))
        End Function

        ''' <summary>Sends a mail to the address through the system mail service.</summary>
        <Extension>
        Public Sub SendMail(address As MailAddress, subject As String, body As String, attachments As IEnumerable(Of IO.FileInfo))
            Using message As New MailMessage With {.Subject = subject, .Body = body}
                message.To.Add(address)
                For Each file In If(attachments, {})
                    message.Attachments.Add(New Attachment(file.FullName))
                Next
                Statics.SystemMail.SendEmail(message)
            End Using
        End Sub

        ''' <summary>The SCSS compiled to CSS by sassc; its error text is thrown when it fails.</summary>
        <Extension>
        Public Function ToCss(scss As String) As String
            Dim start As New ProcessStartInfo("sassc", "--stdin --style expanded") With {.RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using sassc = Process.Start(start)
                sassc.StandardInput.Write(scss)
                sassc.StandardInput.Close()
                Dim css = sassc.StandardOutput.ReadToEnd
                Dim errors = sassc.StandardError.ReadToEnd
                sassc.WaitForExit()
                If sassc.ExitCode <> 0 Then Throw New SydadexException(errors)
                Return css
            End Using
        End Function

    End Module

    Public Module Session
        ''' <summary>The localizators of the files read in this session.</summary>
        Public ReadOnly Property FilesReaded As New List(Of String)
    End Module

    ''' <summary>What the session did: each step is recorded and then run.</summary>
    Public Class SessionInformation
        Public Shared ReadOnly Property Steps As New List(Of String)
        Public Shared Sub Add(description As String, action As Action)
            SyncLock Steps
                Steps.Add(description)
            End SyncLock
            action()
        End Sub
    End Class

End Namespace

' Sends mail through Amazon Simple Email Service, always from an address built from this machine's
' name, with replies directed to the message's own sender. TrySendMessageCrono reports text and an
' optional exception to the admin address without throwing.
Imports System.Net.Mail
Imports Amazon.SimpleEmail.Model
Imports Sydadex.Common
Imports Crono.Sql
Imports MimeKit

Public Class SystemMail
    Implements ISystemMail

    Public Sub New()
    End Sub

    Private Const SesAccessKey As String = "YOUR_SES_ACCESS_KEY"
    Private Const SesSecretKey As String = "YOUR_SES_SECRET_KEY"
    Private Const Subdomain As String = "system.crono.example"

    Public Shared Property AmazonKey As New AmazonKey With {.AccessKey = SesAccessKey, .SecretKey = SesSecretKey}

    Public Sub SendEmail(message As MailMessage, Optional key As IAmazonKey = Nothing) Implements ISystemMail.SendEmail
        key = If(key, AmazonKey)

        ' Reply-to is the first reply address, else From, else the configured default; its display
        ' name is reused while the sending address becomes FromMail.
        Dim replyTo = message.ReplyToList.FirstOrDefault.IfIsNull(message.From).IfIsNull(DefaultFromAddress())
        Dim from As New MailAddress(FromMail, replyTo.DisplayName)
        Dim client As New AmazonClient(key)

        ' Attachments need a raw MIME send; otherwise the simple send is used.
        If message.Attachments.IsNotNullOrEmpty Then
            client.SimpleEmail.SendRawEmail(message, from, replyTo)
        Else
            client.SimpleEmail.SendEmail(message, from, replyTo)
        End If

    End Sub

    ''' <summary>
    ''' The overloads chain: no arguments takes the configured display name, the next adds the
    ''' configured address, and this one fills empty or missing parts with fixed fallbacks,
    ''' including when no mail account exists.
    ''' </summary>
    Public Shared Function DefaultFromAddress(address As String, displayName As String) As MailAddress
        Dim addr = address.NullIfEmpty.IfIsNull("no-replay@system.crono.example")
        Dim disP = displayName.NullIfEmpty.IfIsNull("Crono")
        Return New MailAddress(addr, disP)
    End Function

    Public Shared Function DefaultFromAddress(displayName As String) As MailAddress
        Dim address = Config.MailAccount?.FromAddress
        Return DefaultFromAddress(address, displayName)
    End Function

    Public Shared Function DefaultFromAddress() As MailAddress
        Return DefaultFromAddress(Config.MailAccount?.DisplayName)
    End Function

    Private Shared ReadOnly Property FromMail As String
        Get
            ' Spaces become underscores and the result is lowercased, so a cleaned name of Office
            ' PC gives office_pc as the local part.
            Dim part1 As String = Device.ComputerName.RemoveNotNormalChars.Replace(" ", "_").ToLower
            Return String.Format("{0}@{1}", part1, Subdomain)
        End Get
    End Property

    Public Shared ReadOnly Property AdminMail As MailAddress
        Get
            Return "sg/F6Ia+TxcLkfd+mqOPVrfk5vxYY1Do".Decrypt(Nothing).ToMailAddress(Nothing)
        End Get
    End Property

    Public Sub TrySendMessageCrono(subject As String, body As String, Optional ex As Exception = Nothing) Implements ISystemMail.TrySendMessageCrono
        ' Nothing is sent while testing, and any failure, including building the body, is caught
        ' here, so the caller never sees an error.
        Try
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine(body)
            If ex IsNot Nothing Then
                sb.AppendLine()
                sb.AppendLine()
                sb.AppendLine(ex.FullMessage)
            End If

            If Not CurrentDomain.IsTesting Then
                AdminMail.SendMail(subject, sb.ToString, Nothing)
            End If
        Catch ex2 As Exception
        End Try
    End Sub

End Class

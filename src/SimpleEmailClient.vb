' Sends MailMessage objects through Amazon SES, using a client built from an AmazonClient's
' credentials and region. SendRawEmail converts the message to MIME with MimeKit, so attachments
' travel with it. SendEmail uses the simple SES request, which carries no attachments, so it
' appends a notice that names them instead. Both methods default the reply-to to the sender and
' block until SES answers.
Imports Amazon.S3.Model
Imports Amazon.SimpleEmail.Model
Imports Sydadex.Common
Imports Sydadex.Common.Language
Imports Sydadex.Sql
Imports System.Net.Mail
Imports System.Text
Imports MimeKit

Public Class SimpleEmailClient

    Private _Client As Amazon.SimpleEmail.AmazonSimpleEmailServiceClient

    ''' <summary>
    ''' Shared canned ACLs for public read or for full control by the bucket owner.
    ''' </summary>
    Public Shared PublicReadACL As Amazon.S3.S3CannedACL = Amazon.S3.S3CannedACL.PublicRead
    Public Shared PrivateACL As Amazon.S3.S3CannedACL = Amazon.S3.S3CannedACL.BucketOwnerFullControl

    ' Properties
    Public ReadOnly Property Client As Amazon.SimpleEmail.AmazonSimpleEmailServiceClient
        Get
            Return Me._Client
        End Get
    End Property

    Friend Sub New(client As AmazonClient)
        Me._Client = New Amazon.SimpleEmail.AmazonSimpleEmailServiceClient(client.Credentials, client.Region)
    End Sub

    Public Sub SendRawEmail(mailMessage As MailMessage, fromAddress As MailAddress, Optional replyAddress As MailAddress = Nothing)
        Dim message As New MimeMessage
        Dim builder As New BodyBuilder()

        If mailMessage.IsBodyHtml Then
            builder.HtmlBody = mailMessage.Body
        Else
            builder.TextBody = mailMessage.Body
        End If

        message.From.Add(New MailboxAddress(fromAddress.DisplayName, fromAddress.Address))
        mailMessage.To.EmptyIfNull().ForEach(Sub(m) message.To.Add(New MailboxAddress(m.DisplayName, m.Address)))
        mailMessage.Bcc.EmptyIfNull().ForEach(Sub(m) message.Bcc.Add(New MailboxAddress(m.DisplayName, m.Address)))
        mailMessage.CC.EmptyIfNull().ForEach(Sub(m) message.Cc.Add(New MailboxAddress(m.DisplayName, m.Address)))

        message.Subject = mailMessage.Subject
        ' Falls back to the sender's address when no reply address is given, and adds a reply-to
        ' only if an address results.
        Dim replyAddressToUse As String = (replyAddress?.Address).IfIsNull(fromAddress?.Address)
        If replyAddressToUse.IsNotNullOrEmpty Then message.ReplyTo.Add(New MailboxAddress(Nothing, replyAddressToUse))

        ' Attachments go into the builder by name and stream, so they must be added before
        ' ToMessageBody builds the body.
        For Each a As Attachment In mailMessage.Attachments.EmptyIfNull()
            builder.Attachments.Add(a.Name, a.ContentStream)
        Next

        message.Body = builder.ToMessageBody()

        ' The send is awaited inside the Using so the stream behind RawMessage stays open while
        ' the request goes out; Wait rethrows failures wrapped in an AggregateException.
        Using ms As New System.IO.MemoryStream
            message.WriteTo(ms)
            Dim request As New Amazon.SimpleEmail.Model.SendRawEmailRequest With {.RawMessage = New RawMessage(ms)}
            Me.Client.SendRawEmailAsync(request).Wait()
        End Using

    End Sub

    Public Sub SendEmail(mailMessage As MailMessage, fromAddress As MailAddress, Optional replyAddress As MailAddress = Nothing)
        Dim bodyText As New System.Text.StringBuilder
        ' The body is followed by the attachment notice, or by nothing when there are no
        ' attachments.
        bodyText.AppendLine(mailMessage.Body)
        bodyText.Append(Me.GetAttachmentWarning(mailMessage).EmptyIfNull)

        Dim body As New Content(bodyText.ToString)

        Dim msg As New Message With {.Subject = New Content(mailMessage.Subject)}
        If mailMessage.IsBodyHtml Then msg.Body = New Body With {.Html = body} Else msg.Body = New Body(body)

        ' Only addresses are sent and display names are dropped; empty recipient lists become
        ' Nothing rather than empty lists.
        Dim destination As New Destination With {
            .ToAddresses = mailMessage.To.EmptyIfNull().Select(Function(m) m.Address).ToList.NullIfEmpty,
            .BccAddresses = mailMessage.Bcc.EmptyIfNull().Select(Function(m) m.Address).ToList.NullIfEmpty,
            .CcAddresses = mailMessage.CC.EmptyIfNull().Select(Function(m) m.Address).ToList.NullIfEmpty
            }
        Dim replyAddressToUse As String = (replyAddress?.Address).IfIsNull(fromAddress?.Address)
        ' Source is written as "Name <address>"; a missing reply address leaves ReplyToAddresses
        ' as Nothing.
        Dim email As New Amazon.SimpleEmail.Model.SendEmailRequest With {.Source = $"{fromAddress.DisplayName} <{fromAddress.Address}>",
            .Destination = destination, .ReplyToAddresses = {replyAddressToUse}.SkipNulls.ToList.NullIfEmpty, .Message = msg}

        Me.Client.SendEmailAsync(email).Wait()
    End Sub

    ''' <summary>
    ''' Returns Nothing with no attachments. Otherwise it builds a block framed by dash lines: the
    ''' singular label and the name for one attachment, or the plural label and the names joined by
    ''' JoinComma for several, followed by a line asking for a mail server.
    ''' </summary>
    Private Function GetAttachmentWarning(message As MailMessage) As String
        Dim attachments = message.Attachments.EmptyIfNull().Select(Function(fi) fi.Name).ToList
        If attachments.Count = 0 Then Return Nothing

        Dim messageBuilder As New System.Text.StringBuilder
        messageBuilder.AppendLine()
        messageBuilder.AppendLine("---------")
        If attachments.Count = 1 Then
            messageBuilder.AppendLine($"{AttachmentNotIncluded}: {attachments.Single}")
        Else
            messageBuilder.AppendLine($"{AttachmentsNotIncluded}: {attachments.JoinComma}")
        End If
        messageBuilder.AppendLine(SetUpAMailServerToSendAttachments)
        messageBuilder.AppendLine("---------")
        Return messageBuilder.ToString()
    End Function

End Class

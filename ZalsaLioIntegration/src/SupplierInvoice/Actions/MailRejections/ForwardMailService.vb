Imports MimeKit
Imports MimeKit.Tnef
Imports System.IO
Imports System.Threading

Namespace SupplierInvoice.Actions.MailRejections
''' <summary>
''' Forwards a stored mail to one or more ";"-separated addresses, copying its attachments, subject
''' and body.
''' </summary>
Public Class ForwardMailService
    Private ReadOnly _smtpMailSender As SmtpMailSender
    Private ReadOnly _logger As Action(Of Exception, String)
    Private ReadOnly _systemMail As String

    Public Sub New(smtpMailSender As SmtpMailSender, systemMail As String, Optional errorLogger As Action(Of Exception, String) = Nothing)
        _smtpMailSender = smtpMailSender
        _systemMail = systemMail
        _logger = errorLogger
    End Sub

    Public Sub ForwardEmail(forwardEmailAddress As String, mailBytes As Byte())
        ' VB string comparison treats Nothing as "", so a Nothing address also skips forwarding.
        If forwardEmailAddress <> "" Then
            Try
                ' FIRST: Load the original email from the byte array
                Dim originalMimeMessage = MimeMessage.Load(New MemoryStream(mailBytes), CancellationToken.None)

                ' THEN: (And only then) create a new MailMessage
                Dim forwardMessage = New System.Net.Mail.MailMessage

                forwardMessage.From = New System.Net.Mail.MailAddress(_systemMail)
                For Each mailAddress In Split(forwardEmailAddress, ";")
                    forwardMessage.To.Add(Trim(mailAddress))
                Next

                ' Copy outlook-files attachments (EX=MSG att of MP3-file)
                For Each attachment As MimePart In originalMimeMessage.BodyParts _
                    .OfType(Of TnefPart) _
                    .SelectMany(Function(x) x.ExtractAttachments) _
                    .OfType(Of MimePart)()
                    ' TNEF contents are unpacked first, so they arrive as ordinary attachments.
                    forwardMessage.Attachments.Add(New System.Net.Mail.Attachment(GetAttachmentStream(attachment), attachment.FileName))
                Next

                ' Only named parts are attached, inline ones too, as MailAttachmentService takes them; the
                ' body parts have no name, and the TNEF part itself is skipped, as its contents were
                ' unpacked above. MessagePart entries are not MimePart and are skipped.
                For Each attachment As MimePart In originalMimeMessage.BodyParts.OfType(Of MimePart)() _
                    .Where(Function(x) Not String.IsNullOrEmpty(x.FileName) AndAlso Not TypeOf x Is TnefPart)
                    forwardMessage.Attachments.Add(New System.Net.Mail.Attachment(GetAttachmentStream(attachment), attachment.FileName))
                Next

                ' Copy body content (OPTIONAL)
                forwardMessage.Subject = originalMimeMessage.Subject

                ' HTML wins over plain text. The fixed text is used only when both are empty.
                If Not String.IsNullOrEmpty(originalMimeMessage.HtmlBody) Then
                    forwardMessage.Body = originalMimeMessage.HtmlBody
                    forwardMessage.IsBodyHtml = True
                ElseIf Not String.IsNullOrEmpty(originalMimeMessage.TextBody) Then
                    forwardMessage.Body = originalMimeMessage.TextBody
                Else
                    forwardMessage.Body = "Vidarebefodrad från Melroro"
                End If

                ' Send the message
                _smtpMailSender.Send(forwardMessage)
            Catch ex As Exception
                ' Any failure, from loading through sending, is only logged, and nothing is
                ' forwarded.
                _logger?.Invoke(ex, ex.Message)
            End Try
        End If
    End Sub
    Private Shared Function GetAttachmentStream(attachment As MimeEntity) As Stream
        ' Each attachment gets its own stream, holding decoded content rather than the
        ' transfer-encoded text.
        Dim contentStream As New MemoryStream()
        If TypeOf attachment Is MessagePart Then
            DirectCast(attachment, MessagePart).Message.WriteTo(contentStream, CancellationToken.None)
        Else
            DirectCast(attachment, MimePart).Content.DecodeTo(contentStream, CancellationToken.None)
        End If
        ' Rewind so the attachment is read from the start; left at the end, it would be read as
        ' empty.
        contentStream.Position = 0
        Return contentStream
    End Function
End Class
End Namespace

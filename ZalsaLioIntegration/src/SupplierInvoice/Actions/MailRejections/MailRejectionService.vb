' Turns one received mail into rejection notices. Each registered factory builds a provider from
' the parsed message, each provider builds a MailMessage, and the raw mail is attached as an .eml
' file before the shared SmtpMailSender sends it. Factories must be added with Use before
' SendRejectionMails runs, and they are sent in the order they were added.
Imports System.IO
Imports System.Net.Mail
Imports MimeKit
Imports ZalsaLio.Integration.MelroroIntegration.SupplierInvoice.Actions.MailRejections.Interfaces

Namespace SupplierInvoice.Actions.MailRejections
Public Class MailRejectionService
    Private _factories As List(Of IMailRejectionFactory)
    Private ReadOnly _smtpMailSender As SmtpMailSender
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _systemMail As String
    Private ReadOnly _systemName As String

    Public Sub New(smtpMailSender As SmtpMailSender, systemMail As String, systemName As String, Optional logAction As Action(Of String) = Nothing)
        _smtpMailSender = smtpMailSender
        _systemMail = systemMail
        _systemName = systemName
        _log = logAction

        _factories = New List(Of IMailRejectionFactory)()
    End Sub
    Public Sub Use(factory As IMailRejectionFactory)
        _factories.Add(factory)
    End Sub
    Public Sub SendRejectionMails(mailBytes As Byte())
        Try

            Dim originalMimeMessage As MimeMessage = MimeMessage.Load(New MemoryStream(mailBytes))

            ' The mail is parsed once, and every factory gets the same MimeMessage, sender address
            ' and system name.
            Dim mailRejectionProviders As List(Of IMailRejectionProvider) = _factories.Select(Function(factory) factory.Create(originalMimeMessage, _systemMail, _systemName)).ToList()

            ' With no providers the call only logs, and the loop below sends nothing.
            If Not mailRejectionProviders.Any() Then
                _log?.Invoke("No rejection mails was sent, no rejection providers provided")
            End If

            Randomize()
            ' Int(Rnd()*9000) lies in 0..8999, so the number is 1000..9999 and always has four
            ' digits; Rnd 0.25 gives 2250 + 1000 = 3250.
            Dim randomNumber As String = CStr(CInt(Int(Rnd() * 9000)) + 1000)

            Dim emailName = $"{Date.Now.ToString("yyyyMMdd.HHmmss")}-{Right(randomNumber, 4)}.eml"
            ' One Attachment, over one stream of the original bytes, is added to every rejection
            ' mail.
            Dim mailAttachment = New Attachment(New MemoryStream(mailBytes), emailName)
            mailAttachment.ContentDisposition.FileName = emailName

            ' An exception from building or sending ends the loop, so later providers send
            ' nothing, and the catch only logs it.
            For Each mailRejectionProvider As IMailRejectionProvider In mailRejectionProviders
                Dim rejectionMail As MailMessage = mailRejectionProvider.CreateMail()
                rejectionMail.Attachments.Add(mailAttachment)

                _log?.Invoke($"Send rejection mail of Type {mailRejectionProvider.ProviderName} to {Join(rejectionMail.To.Select(Function(x) x.Address).ToArray(), ", ")}")

                _smtpMailSender.Send(rejectionMail)
            Next
        Catch ex As Exception
            _log?.Invoke($"Rejection mail error - {ex.Message}")
        End Try
    End Sub
End Class
End Namespace

' Defines the supplier-invoice rejection that goes back to the original sender. The factory stores
' a function that picks the recipient from each incoming message. The provider fixes its subject
' and body in the constructor and quotes the original plain text. The module registers the factory
' with the first From mailbox as the recipient.
Imports System.Text
Imports MimeKit
Imports ZalsaLio.Integration.MelroroIntegration.SupplierInvoice.Actions.MailRejections.Interfaces

Namespace SupplierInvoice.Actions.MailRejections.Providers
Public Class SupplierInvoiceRejectionToSenderFactory
    Implements IMailRejectionFactory

    Private ReadOnly _sendTo As Func(Of MimeMessage, String)

    Public Sub New(sendTo As Func(Of MimeMessage, String))
        _sendTo = sendTo
    End Sub

    Public Function Create(mimeMessage As MimeMessage, systemMail As String, systemName As String) As IMailRejectionProvider Implements IMailRejectionFactory.Create
        ' The recipient function is evaluated against the message being rejected, so each notice
        ' goes to that message's own sender.
        Return New SupplierInvoiceRejectionToSender(mimeMessage, systemMail, systemName, _sendTo.Invoke(mimeMessage))
    End Function
End Class

Public Class SupplierInvoiceRejectionToSender
    Inherits BaseMailRejectionProvider

    Private _ProviderName As String = "SupplierInvoiceRejectionToSender"
    Private _Subject As String
    Private _Body As String

    Public Sub New(mimeMessage As MimeMessage, systemMail As String, systemName As String, sendTo As String)
        ' The base keeps the system address and recipient list, and CreateMail later reads the
        ' Subject and Body set here.
        MyBase.New(mimeMessage, systemMail, sendTo)

        _Subject = $"Felaktig faktura via E-post - {systemName}"

        Dim bodyBuilder As New StringBuilder()

        bodyBuilder.AppendLine("E-postade fakturor måste innehålla minst en pdf-faktura eller minst en zip-fil med pdf-fakturor.")
        bodyBuilder.AppendLine("Vänligen kontakta avsändaren för att utreda vad som kan orsaka detta fel")
        bodyBuilder.AppendLine("")
        bodyBuilder.AppendLine("")
        bodyBuilder.AppendLine("Originalmedelandet:")
        ' With no plain-text part, TextBody is Nothing and only a line break is added.
        bodyBuilder.AppendLine(mimeMessage.TextBody)

        _Body = bodyBuilder.ToString()
    End Sub

    Public Overrides ReadOnly Property ProviderName As String
        Get
            Return _ProviderName
        End Get
    End Property

    Public Overrides ReadOnly Property Subject As String
        Get
            Return _Subject
        End Get
    End Property

    Public Overrides ReadOnly Property Body As String
        Get
            Return _Body
        End Get
    End Property
End Class

Public Module MailRejectionServiceUseSupplierInvoiceRejectionToSender
    Public Sub UseSupplierInvoiceRejectionToSender(mailService As MailRejectionService)
        ' The first From mailbox decides the recipient. With none, the address is Nothing, and
        ' CreateMail gets an empty recipient list, which To.Add rejects.
        mailService.Use(New SupplierInvoiceRejectionToSenderFactory(
                            Function(message As MimeMessage) message.From.Mailboxes.FirstOrDefault()?.Address))
    End Sub
End Module
End Namespace

' Defines the supplier-invoice rejection that goes to a fixed system manager address. The factory
' gives every provider the same stored address. Each provider summarises the sender and the
' recipients of the rejected mail in a fixed subject and body. The module registers the factory
' only when the configured address is not blank.
Imports System.Text
Imports MimeKit
Imports ZalsaLio.Integration.MelroroIntegration.SupplierInvoice.Actions.MailRejections.Interfaces

Namespace SupplierInvoice.Actions.MailRejections.Providers
Public Class SupplierInvoiceRejectionToSystemManagerFactory
    Implements IMailRejectionFactory

    Private ReadOnly _sendTo As String

    Public Sub New(sendTo As String)
        _sendTo = sendTo
    End Sub

    Public Function Create(mimeMessage As MimeMessage, systemMail As String, systemName As String) As IMailRejectionProvider Implements IMailRejectionFactory.Create
        ' The incoming message affects only the body text, never the recipient.
        Return New SupplierInvoiceRejectionToSystemManager(mimeMessage, systemMail, systemName, _sendTo)
    End Function
End Class

Public Class SupplierInvoiceRejectionToSystemManager
    Inherits BaseMailRejectionProvider

    Private _ProviderName As String = "SupplierInvoiceRejectionToSystemManager"
    Private _Subject As String
    Private _Body As String

    Public Sub New(mimeMessage As MimeMessage, systemMail As String, systemName As String, sendTo As String)
        MyBase.New(mimeMessage, systemMail, sendTo)

        ' This is Nothing when there is no From mailbox, and it then interpolates as an empty
        ' string.
        Dim senderEmail = mimeMessage.From.Mailboxes.FirstOrDefault()?.Address
        ' The To addresses come first and Cc addresses not already in To are added after them: To
        ' {x} and Cc {x, y} give "x, y".
        Dim recipientsList = mimeMessage.To.Mailboxes.Select(Function(x) x.Address).Union(mimeMessage.Cc.Mailboxes.Select(Function(x) x.Address))
        Dim recipients = Join(recipientsList.ToArray(), ", ")

        _Subject = $"Felaktig leverantörsfaktura - {systemName}"

        Dim bodyBuilder As New StringBuilder()
        ' The sender and the joined recipient list are the only parts of the body that change from
        ' mail to mail.
        bodyBuilder.AppendLine($"Felaktig leverantörsfaktura från {senderEmail} to {recipients}")
        bodyBuilder.AppendLine("")
        bodyBuilder.AppendLine("")
        bodyBuilder.AppendLine("E-postade fakturor måste innehålla minst en pdf-faktura eller minst en zip-fil med pdf-fakturor.")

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

Public Module MailRejectionServiceUseSupplierInvoiceRejectionToSystemManager
    Public Sub UseSupplierInvoiceRejectionToSystemManager(mailService As MailRejectionService, adminEmailSystemManager As String)
        ' A whitespace-only address registers nothing. Otherwise the raw value is stored and split
        ' and trimmed later in CreateMail.
        If Trim(adminEmailSystemManager) <> "" Then
            mailService.Use(New SupplierInvoiceRejectionToSystemManagerFactory(adminEmailSystemManager))
        End If
    End Sub
End Module
End Namespace

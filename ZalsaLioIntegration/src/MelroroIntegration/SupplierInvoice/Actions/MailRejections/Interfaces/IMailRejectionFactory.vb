' Contracts for building a rejection mail: the factory turns an incoming MIME message plus system
' mail and name strings into a provider, which names itself and produces a System.Net.Mail
' message.
Imports MimeKit
Imports System.Net.Mail
Namespace MelroroIntegration.SupplierInvoice.Actions.MailRejections.Interfaces
Public Interface IMailRejectionFactory
    Function Create(mimeMessage As MimeMessage, systemMail As String, systemName As String) As IMailRejectionProvider
End Interface

Public Interface IMailRejectionProvider
    ReadOnly Property ProviderName As String
    Function CreateMail() As MailMessage
End Interface
End Namespace

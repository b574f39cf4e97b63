' Gives every rejection mail the same shape: the sender is the system address, the recipients come
' from a semicolon-separated list, and the subject and body come from the subclass overrides.
Imports System.Net.Mail
Imports MimeKit
Imports ZalsaLio.Integration.MelroroIntegration.SupplierInvoice.Actions.MailRejections.Interfaces

Namespace SupplierInvoice.Actions.MailRejections.Providers
Public MustInherit Class BaseMailRejectionProvider
    Implements IMailRejectionProvider

    Private ReadOnly _systemMail As String
    Private ReadOnly _mimeMessage As MimeMessage
    Private ReadOnly _sendTo As String

    Protected Sub New(mimeMessage As MimeMessage, systemMail As String, sendTo As String)
        _systemMail = systemMail
        _mimeMessage = mimeMessage
        _sendTo = sendTo
    End Sub

    Public MustOverride ReadOnly Property ProviderName As String Implements IMailRejectionProvider.ProviderName
    Public MustOverride ReadOnly Property Subject As String
    Public MustOverride ReadOnly Property Body As String
    Public Function CreateMail() As MailMessage Implements IMailRejectionProvider.CreateMail
        ' Create mail in default format
        Dim message As New MailMessage()

        ' From and to
        message.From = New MailAddress(_systemMail)
        ' Each entry is trimmed, so "a; b" gives two recipients. An empty entry, such as one from
        ' a trailing semicolon or an empty list, makes To.Add throw.
        For Each address In Split(_sendTo, ";")
            message.To.Add(Trim(address))
        Next

        ' Descriptions
        message.Subject = Subject
        message.Body = Body

        Return message
    End Function
End Class
End Namespace

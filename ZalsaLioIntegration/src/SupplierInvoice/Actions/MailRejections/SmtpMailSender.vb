' Sends each MailMessage through a new SmtpClient for the configured host, which is disposed after
' the send, and adds basic credentials when they are configured.
Imports System.Net
Imports System.Net.Mail
Namespace SupplierInvoice.Actions.MailRejections
Public Class SmtpMailSender
    Private ReadOnly _smtpServer As String
    Private ReadOnly _smtpServerUsername As String
    Private ReadOnly _smtpServerPassword As String

    Public Sub New(smtpServer As String, smtpServerUsername As String, smtpServerPassword As String)
        _smtpServer = smtpServer
        _smtpServerUsername = smtpServerUsername
        _smtpServerPassword = smtpServerPassword
    End Sub

    Public Sub Send(message As MailMessage)

        Using mySmtpClient As New SmtpClient(_smtpServer)

        ' Credentials are set when either value is non-blank. Trim turns Nothing into "", so if
        ' both are Nothing the mail is sent without authentication.
        If Trim(_smtpServerUsername) <> "" Or Trim(_smtpServerPassword) <> "" Then
            ' set smtp-client with basicAuthentication
            Dim basicAuthenticationInfo As New NetworkCredential(_smtpServerUsername, _smtpServerPassword)
            mySmtpClient.Credentials = basicAuthenticationInfo
        End If

        mySmtpClient.Send(message)
        End Using
    End Sub
End Class
End Namespace

Namespace Ftp.Models
Public Class FtpConfigurationValidationResult
    Public Property Message As String
    Public Property Valid As Boolean
End Class

Public Class BaseFtpConfiguration
    Public Property Host As String
    Public Property Username As String
    Public Property Password As String

    Public Function Validate() As FtpConfigurationValidationResult
        ' The result starts valid with an empty message, and only the Host check below can change
        ' it.
        Dim result As New FtpConfigurationValidationResult With {.Message = "", .Valid = True}
        If Not Me.Host.StartsWith("ftp://") Then
            result.Valid = False
            result.Message = "Host property must start with a protocol specification (ftp://, http://, ...)"
        End If
        Return result
    End Function
End Class
End Namespace

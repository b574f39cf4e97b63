' Settings for an FTP import: the remote source URL, the local target folder, a wildcard that
' matches all files by default, and the remote post-download action and folder.
Namespace Ftp.Models
Public Class ImportConfiguration
    Inherits BaseFtpConfiguration

    Public Property RemotePostProcessAction As RemoteFilePostProcessAction
    Public Property RemoteFilePostProcessPath As String
    Public Property FromUrl As String
    Public Property ToFolder As String
    Public Property Predicate As String = "*.*"

End Class
End Namespace

' Settings for an FTP export: the local source folder, the target URL, a file-name wildcard that
' matches all files by default, and the handling for each uploaded file.
Namespace Ftp.Models
Public Class ExportConfiguration
    Inherits BaseFtpConfiguration

    Public Property FromFolder As String
    Public Property ToUrl As String
    Public Property LocalPostProcessAction As LocalFilePostProcessAction
    Public Property LocalFilePostProcessPath As String
    Public Property Predicate As String = "*.*"

End Class
End Namespace

' None (0) matches no PostProcess case in either class, so files stay where they are.
Namespace Ftp.Models
Public Enum RemoteFilePostProcessAction As Integer
    None = 0
    Delete = 1
    Move = 2
End Enum
End Namespace

' Three members valued 0 to 2; the brackets allow the keyword Nothing as a name.
Namespace Ftp.Models
Public Enum RemoteFilePostProcessAction
    Delete
    Move
    [Nothing]
End Enum
End Namespace

' Empty class: it declares no members of its own.
Namespace Symbrio.Actions
Public Class Export
End Class
End Namespace

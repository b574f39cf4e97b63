' Derives from the Fortnox 3 sync handler and overrides Execute, which takes a sync configuration
' and runs no statements.
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Data
Imports system.Data.SqlClient
Imports ZalsaLio.Data.Models
Imports ZalsaLio.Data.Extensions


Namespace Fortnox3
Public Class Fortnox3CustomerImporter

    Inherits Fortnox3SyncHandler

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub Execute(syncConfig As external_sync_config)

    End Sub

End Class
End Namespace

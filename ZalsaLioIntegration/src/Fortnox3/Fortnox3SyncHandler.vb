' Base class for Fortnox 3 sync handlers; its Execute does nothing and is meant to be overridden.
Imports ZalsaLio.Data
Imports ZalsaLio.Data.Models

Namespace Fortnox3

Public Class Fortnox3SyncHandler

    Public Sub New()
    End Sub

    Public Overridable Sub Execute(syncConfig As external_sync_config)
    End Sub

End Class

End Namespace

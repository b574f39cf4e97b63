Namespace Global.ZalsaLio.ExternalSync.DatabaseExport
    ''' <summary>
    ''' The database export step of the sync chain, run like the Upsales and Agresso handlers with
    ''' the config's entity. No resource type or export for it is named anywhere in the program, so
    ''' no config selects work here and Run does nothing.
    ''' </summary>
    Public Class SyncHandler
        Public Shared Sub Run(dsn As String, syncConfig As ZalsaLio.EntityFramework.ExternalSyncConfig)
        End Sub
    End Class
End Namespace

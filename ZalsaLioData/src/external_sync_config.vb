''' <summary>
''' Entity for table external_sync_config, keyed on id. Its status, times and error text are
''' nullable, and the two parameter columns are free-form strings that any reader must interpret
''' itself.
''' </summary>
Public Class external_sync_config

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property int_resourcetype As Nullable(Of Integer)
    Public Property int_status As Nullable(Of Integer)
    Public Property time_sync As Nullable(Of Date)
    Public Property str_synckey As String
    Public Property str_parameter1 As String
    Public Property str_parameter2 As String
    Public Property time_lastrun As Nullable(Of Date)
    Public Property str_syncerror As String

End Class

#Region "CQRS"
''' <summary>
''' Base class for adapters that share one SqlConnection in _conn; UpdateDb replaces _command on
''' every statement it runs.
''' </summary>
Public MustInherit Class IntegrationAdapter
    Protected _status As Integer
    Protected _conn As SqlClient.SqlConnection
    Protected _command As SqlClient.SqlCommand

    ''' <summary>
    ''' Upserts by running updateSql and falling back to insertSql when no row changed. It opens
    ''' _conn if closed and closes it before returning, and it returns the row count of the last
    ''' statement run.
    ''' </summary>
    Public Function UpdateDb(updateSql As String, insertSql As String, status As Integer, Optional onInsert As OnInsert = Nothing, Optional onUpdate As OnUpdate = Nothing) As Integer
        Dim rowAffected As Integer = 0
        If _conn.State = System.Data.ConnectionState.Closed Then _conn.Open()

        ' When int_status is 2 the update is skipped, so rowAffected stays 0 and insertSql always
        ' runs.
        If MelroroSyncHandler.int_status <> 2 Then
            _command = New SqlClient.SqlCommand(updateSql, _conn)
            rowAffected = _command.ExecuteNonQuery()

        End If

        If onUpdate IsNot Nothing And rowAffected > 0 Then onUpdate()

        If rowAffected = 0 Then
            _command = New SqlClient.SqlCommand(insertSql, _conn)
            rowAffected = _command.ExecuteNonQuery()
            If onInsert IsNot Nothing And rowAffected > 0 Then onInsert()
        End If

        _conn.Close()
        Return rowAffected
    End Function

    Public Delegate Sub OnUpdate()
    Public Delegate Sub OnInsert()
End Class
Public MustInherit Class ArticleBase
End Class
#End Region

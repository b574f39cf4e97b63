' Opens, reuses or replaces a caller-held OleDb connection depending on whether its connection
' string matches the last one opened, and closes it while discarding any error.
Imports System.Data.OleDb

Partial Module MelroroBL
    Private lastbldsn As Object
    Public Sub openblconnection(ByRef conn As OleDbConnection, ByVal dsn As String)
        If conn Is Nothing Then
            conn = New OleDbConnection(dsn)
            conn.Open()
            lastbldsn = dsn
        Else
            ' lastbldsn is shared by the whole module, so this compares against the most recent
            ' open by any caller.
            If lastbldsn = dsn Then
                If Not conn.State = ConnectionState.Open Then
                    conn.Open()
                End If
            Else
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn = New OleDbConnection(dsn)
                conn.Open()
                lastbldsn = dsn
            End If
        End If
    End Sub

    Sub closeblconnection(ByRef conn As OleDbConnection)
        ' Errors from Close, including a Nothing connection, are swallowed.
        Try
            conn.Close()
        Catch ex As Exception
        End Try
    End Sub

End Module

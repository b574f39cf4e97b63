' Reads the external_sync rows for the configured company that are flagged for readback. For each
' row it chooses a step by object type: types 2 and 3 look the row's id up in a Briljant database
' over OleDb and write the number found back to a local preinvoice or supplierinvoice row, while
' types 0, 1 and 4 need no lookup. The readback flag is cleared only after a row's step succeeds.
' Each row runs in its own Try block, so a failure is logged and the loop continues with the next
' row. Two helpers rescale decimal-looking numbers by 10000.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Http
Imports Serilog
Imports System.Security.Permissions
Imports System.Linq


Partial Module MelroroBriljant

    Private Sub ImportBriljantReadbackId()

        Dim query As String

        Dim conn As New SqlConnection(dsn)
        Dim con As New SqlConnection(dsn)
        Dim con2 As New SqlConnection(dsn)
        Dim con3 As New SqlConnection(dsn)
        Dim con4 As New SqlConnection(dsn)

        Dim newTransaction As Boolean

        conn.Open()
        ' id is the key searched for in Briljant, and int_writebackid is the local row that
        ' receives the result. The outer reader keeps conn busy for the whole loop, so the updates
        ' run on separate connections.
        Dim reader As SqlDataReader = New SqlCommand("select id, int_objecttype, int_writebackid from external_sync where int_readback = 1 and int_company = " & __global__externalSyncConfig.Company, conn).ExecuteReader
        While reader.Read

            ' This is reset for every row. A row whose type has no Case, or whose lookup finds
            ' nothing, keeps int_readback = 1 and is tried again on the next run.
            newTransaction = False
            Try
                Select Case reader("int_objecttype")

                    ' Types 0, 1 and 4 do no lookup and only get their flag cleared below.
                    Case 0
                        'transaction
                        'do nothing
                        newTransaction = True

                    Case 1
                        'transaction
                        'do nothing
                        newTransaction = True

                    Case 2

                        ' Type 2 reads from the Briljant company named in Parameter1, and type 3
                        ' from the one in Parameter2.
                        Dim briljantcompany As String = __global__externalSyncConfig.Parameter1
                        ' This matches any fih text that contains the marker, so sync id 57
                        ' matches a fih such as "x (id:57) y".
                        Dim _sql As String = String.Format("select fnr as r from ffa where fih LIKE ""%(id:{0})%""", reader("id"))

                        Dim watch As Stopwatch = Stopwatch.StartNew()
                        ' The temp database is prepared before the connection is opened, and the
                        ' command below runs on connBriljant.
                        CreateTempDatabaseWhenRunningInGroup1(briljantcompany)
                        OpenBriljantConnection(MelroroCommon.connBriljant, briljantcompany)
                        watch.Stop()
                        Dim elapsedMs As Double = watch.Elapsed.TotalMilliseconds
                        watch.Start()
                        Dim cmdBriljant As New OleDbCommand(_sql, connBriljant)
                        Dim reader2 As OleDbDataReader = cmdBriljant.ExecuteReader
                        watch.Stop()
                        elapsedMs = watch.Elapsed.TotalMilliseconds
                        watch.Start()


                        con.Open()
                        ' Every match updates the same preinvoice row, so if Briljant returns
                        ' several fnr values, the last one read is the one kept.
                        While reader2.Read
                            Dim variable As Object = reader2("r")
                            query = "update preinvoice set int_documentno = @documentno where id = @id"
                            MelroroCommon.query = New SqlCommand(query, con)
                            MelroroCommon.query.Parameters.AddWithValue("@documentno", variable)
                            ' The id comes from the outer external_sync row, not from the Briljant
                            ' result.
                            MelroroCommon.query.Parameters.AddWithValue("@id", reader("int_writebackid"))
                            MelroroCommon.query.ExecuteNonQuery()
                            newTransaction = True
                        End While

                        con.Close()


                        ' Det sker intet mer nu.

                        reader2.Close()
                        watch.Stop()
                        elapsedMs = watch.Elapsed.TotalMilliseconds
                        ' The Briljant connection is closed only after reader2, so the next row
                        ' can open it again.
                        CloseBriljantConnection(MelroroCommon.connBriljant)

                    Case 3
                        Dim briljantcompany As String = __global__externalSyncConfig.Parameter2

                        ' Unlike type 2, this is an exact match of ref4 against the sync id.
                        Dim _sql As String = "select fnr as r from rlf where ref4 = '" & reader("id") & "'"

                        Dim watch As Stopwatch = Stopwatch.StartNew()
                        CreateTempDatabaseWhenRunningInGroup1(briljantcompany)
                        OpenBriljantConnection(MelroroCommon.connBriljant, briljantcompany)
                        watch.Stop()
                        Dim elapsedMs As Double = watch.Elapsed.TotalMilliseconds
                        watch.Start()
                        Dim cmdBriljant As New OleDbCommand(_sql, connBriljant)
                        Dim reader2 As OleDbDataReader = cmdBriljant.ExecuteReader
                        watch.Stop()
                        elapsedMs = watch.Elapsed.TotalMilliseconds


                        con.Open()
                        con2.Open()
                        con3.Open()
                        watch.Start()
                        While reader2.Read
                            Dim variable As Object = reader2("r")
                            ' Each match marks the supplier invoice with status 3 and stores its
                            ' document number.
                            query = "update supplierinvoice set int_status = " & 3 & ", int_documentno = @documentno where id = @id"
                            MelroroCommon.query = New SqlCommand(query, con)
                            MelroroCommon.query.Parameters.AddWithValue("@documentno", variable)
                            MelroroCommon.query.Parameters.AddWithValue("@id", reader("int_writebackid"))
                            MelroroCommon.query.ExecuteNonQuery()
                            newTransaction = True
                        End While
                        reader2.Close()
                        watch.Stop()
                        elapsedMs = watch.Elapsed.TotalMilliseconds
                        CloseBriljantConnection(MelroroCommon.connBriljant)
                        con.Close()
                        con2.Close()
                        con3.Close()

                    Case 4
                        'preinvoice
                        'do nothing
                        newTransaction = True

                End Select

                If newTransaction = True Then
                    con4.Open()
                    ' Clearing the flag stops the row from being selected on the next run.
                    query = "update external_sync set int_readback = 0 where id = " & reader("id")
                    MelroroCommon.query = New SqlCommand(query, con4)
                    MelroroCommon.query.ExecuteNonQuery()

                    con4.Close()
                End If

            Catch ex As Exception

                ' The local connections are closed here because calling Open on a SqlConnection
                ' that is already open throws, and that would fail every later row.
                Log.Error(ex, "ERROR externalSyncImportBriljantReadbackId: " + ex.Message)
                If con.State = ConnectionState.Open Then
                    con.Close()
                End If
                If con2.State = ConnectionState.Open Then
                    con2.Close()
                End If
                If con3.State = ConnectionState.Open Then
                    con3.Close()
                End If
                If con4.State = ConnectionState.Open Then
                    con4.Close()
                End If

            End Try

        End While
        reader.Close()
        conn.Close()

    End Sub


    ''' <summary>
    ''' A value with a decimal separator is scaled by 10000. Converting "." to "," assumes the
    ''' current culture reads a comma as the decimal mark, so "1.5" becomes "1,5", then 1.5, then
    ''' "15000". A value with neither separator is returned unchanged.
    ''' </summary>
    Public Function ConvertProjectNumber(ByVal projectNumber As String) As String

        If projectNumber.Contains(".") Then

            Return (Convert.ToDouble(projectNumber.Replace(".", ",")) * 10000).ToString

        ElseIf projectNumber.Contains(",") Then

            Return (Convert.ToDouble(projectNumber) * 10000).ToString


        Else

            Return projectNumber

        End If

    End Function

    ''' <summary>
    ''' This follows the same rule as ConvertProjectNumber, so "2,25" gives 22500.
    ''' </summary>
    Public Function ConvertCustomerNumber(ByVal custumerNumber As String) As String

        If custumerNumber.Contains(".") Then

            Return (Convert.ToDouble(custumerNumber.Replace(".", ",")) * 10000).ToString

        ElseIf custumerNumber.Contains(",") Then

            Return (Convert.ToDouble(custumerNumber) * 10000).ToString


        Else

            Return custumerNumber

        End If

    End Function


End Module

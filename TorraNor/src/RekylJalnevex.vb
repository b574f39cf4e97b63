' Turns queued external_sync entries for one company into XML export files and records each entry
' as completed or failed; for the import types it builds a JalnevexAdapter and calls its fetch
' methods. syncHandlerJalnevex selects pending entries on conn2 with a retry back-off and keeps
' the reader in the module-level rs2. For each row it sets id, runs the attempt statement and
' calls processEntryJalnevex, which reads that same current row through rs2. processEntryJalnevex
' picks the export by int_objecttype, hands the XML to JalnevexAdapter and writes results on conn3
' through the shared query variable. syncStatus is cleared before each entry and set again at the
' end of processEntryJalnevex.
Imports Serilog
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Module RekylJalnevex

    ''' <summary>
    ''' Handles the row rs2 is currently positioned on; it relies on syncHandlerJalnevex having set
    ''' id and on conn3 being usable while conn2 still has rs2 open.
    ''' </summary>
    Sub processEntryJalnevex()
        Dim info As String = ""
        Dim lastbooknr As Integer

        Try
            If sync_debug Then Log.Information("Entering processEntryJalnevex")
            ' Parameter1 of the sync config is used as the output folder by both file exports.
            Dim exportFolder As String = __global__externalSyncConfig.Parameter1

            ' Values outside 0 to 4 match no case, so such an entry skips the export and the
            ' writeback and is marked completed.
            Select Case rs2.Item("int_objecttype")

                Case 0
                    'Exportera farmer
                    Return

                Case 1
                    'Exportera tillägg av farmer
                    Return

                Case 2
                    'Exportera vånummer
                    Return

                Case 3
                    'Exportera leverantörs faktura
                    Dim adapter As New JalnevexAdapter(dsn, __global__externalSyncConfig.Status.Value)
                    Call adapter.ExportSupplierInvoice(rs2.Item("str_data"), exportFolder)

                Case 4
                    'Exportera egen faktura
                    Dim adapter As New JalnevexAdapter(dsn, __global__externalSyncConfig.Status.Value)
                    Call adapter.ExportInvoice(rs2.Item("str_data"), exportFolder)

            End Select

            ' On success the linked invoice's earlier export error is cleared. The file export gets
            ' no document number back, so a supplier invoice keeps its own. Entries without a
            ' writeback id are only marked complete.
            If Not IsDBNull(rs2.Item("int_writebackid")) Then
                Select Case rs2.Item("int_objecttype")
                    Case 2
                        query = New SqlClient.SqlCommand("update preinvoice set int_documentno = " & lastbooknr & ", str_exporterror = '' where id = @writebackid", conn3)
                        query.Parameters.AddWithValue("@writebackid", rs2.Item("int_writebackid"))
                        query.ExecuteNonQuery()

                    Case 3
                        query = New SqlClient.SqlCommand("update supplierinvoice set str_exporterror = '' where id = @writebackid", conn3)
                        query.Parameters.AddWithValue("@writebackid", rs2.Item("int_writebackid"))
                        query.ExecuteNonQuery()

                End Select
            End If

            Log.Information("Completed processing external_sync.id: " & id)

            ' Setting time_completed removes the entry from the selection in syncHandlerJalnevex.
            Dim tmpStr = "update external_sync set time_completed = getdate(), str_debugdata = @debugdata where id = @id"
            ' The write goes through conn3 because conn2 still carries the open reader rs2, and a
            ' SqlConnection serves one open reader at a time unless multiple active result sets
            ' are enabled.
            query = New SqlClient.SqlCommand(tmpStr, conn3)
            query.Parameters.AddWithValue("@debugdata", info)
            query.Parameters.AddWithValue("@id", id)
            query.ExecuteNonQuery()
            If sync_debug Then Log.Information("Completed processEntry")
        Catch ex As Exception
            ' Err.Description here holds the message of the caught exception, so the same text
            ' goes to external_sync.str_error in full and to the invoice tables cut to 255
            ' characters.
            Log.Error(ex, "Aborted processing external_sync.id: " & id)
            Try
                Dim tmpStr = "update external_sync set str_error = @error, str_debugdata = @debugdata where id = @id"
                query = New SqlClient.SqlCommand(tmpStr, conn3)
                query.Parameters.AddWithValue("@error", Err.Description)
                query.Parameters.AddWithValue("@debugdata", info)
                query.Parameters.AddWithValue("@id", id)
                query.ExecuteNonQuery()

                ' A failed preinvoice export leaves its status untouched and only stores the
                ' message.
                If Not IsDBNull(rs2.Item("int_writebackid")) And rs2.Item("int_objecttype") = 2 Then
                    Log.Information("Setting exporterror on preinvoice with id " & rs2.Item("int_writebackid"))
                    query = New SqlClient.SqlCommand("update preinvoice set str_exporterror = @exporterror where id = @writebackid", conn3)
                    query.Parameters.AddWithValue("@exporterror", Left(Err.Description, 255))
                    query.Parameters.AddWithValue("@writebackid", rs2.Item("int_writebackid"))
                    query.ExecuteNonQuery()
                End If

                If Not IsDBNull(rs2.Item("int_writebackid")) And rs2.Item("int_objecttype") = 3 Then
                    Log.Information("Setting exporterror and status on supplierinvoice with id " & rs2.Item("int_writebackid"))
                    ' Status changes only in two cases: 2 with no document number becomes 1, and 3
                    ' becomes 6. For example int_status 2 with int_documentno null gives 1, 2 with
                    ' int_documentno 5 stays 2, and 4 stays 4.
                    query = New SqlClient.SqlCommand("update supplierinvoice set str_exporterror = @exporterror, int_status = (case when int_status = " & 2 & " and isnull(int_documentno, 0) = 0 then " & 1 & " when int_status = " & 3 & " then " & 6 & " else int_status end) where id = @writebackid", conn3)
                    query.Parameters.AddWithValue("@exporterror", Left(Err.Description, 255))
                    query.Parameters.AddWithValue("@writebackid", rs2.Item("int_writebackid"))
                    query.ExecuteNonQuery()
                End If

            Catch ex2 As Exception
                ' If recording the error fails too, it is only logged; the entry keeps
                ' time_completed null and is picked up again once the back-off in
                ' syncHandlerJalnevex allows it.
                Log.Error(ex2, ex2.ToString)
            End Try
        End Try

        ' Reached both after a completed entry and after a caught failure, because both Catch
        ' blocks swallow their exceptions.
        syncStatus = True
    End Sub

    Sub syncHandlerJalnevex()

        ' The shared conn gets a new connection object on every call, before the resource type is
        ' known; of the cases below only the supplier import passes conn to its commands.
        conn = New SqlClient.SqlConnection(dsn)
        ' ResourceType of the global config selects a single action per call; types not listed do
        ' nothing.
        Select Case __global__externalSyncConfig.ResourceType
            Case ExternalSyncType.ImportJalnevexArticle
                Return
            Case ExternalSyncType.ImportJalnevexCustomer
                'Exportera kontoplan
                Return
            Case ExternalSyncType.ImportJalnevexInvoice
                'Exportera projekt
                Return
            Case ExternalSyncType.ImportJalnevexPrice
                'Exportera allmänna uppgifter
                Return
            Case ExternalSyncType.ImportJalnevexPricelist
                'Exportera verifikationer
                Return
            Case ExternalSyncType.ImportJalnevexSupplierinvoice
                'Exportera leverantörsreskontra
                Return
            Case ExternalSyncType.ImportJalnevexVoucher
                'Exportera kundreskontra

            Case ExternalSyncType.ExportJalnevex
                ' The select runs only when this check reports work for the configured company;
                ' otherwise the case ends with nothing done.
                If RekylSyncHandler.externalSyncToProcessExists(__global__externalSyncConfig.Company.Value) Then
                    ' Retry back-off by int_attempts: 0 is taken at once, 1 after 600 seconds, 2
                    ' after 7200 seconds, 3 after 72000 seconds, and 4 or more is never selected
                    ' again. An entry with int_noretry set is taken only while its attempt count
                    ' is 0. The company is concatenated into the text rather than passed as a
                    ' parameter.
                    Dim strSQL = "select * from external_sync with (nolock) where time_completed is null and int_company = " & _
                            __global__externalSyncConfig.Company & _
                            " and ( (isnull(int_attempts, 0) = 0) or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) ) and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) order by int_company, id"

                    query = New SqlClient.SqlCommand(strSQL, conn2)
                    ' rs2 is module-level; processEntryJalnevex and the adapter export methods
                    ' read the current row from it, so they are only meaningful inside this loop.
                    rs2 = query.ExecuteReader

                    Try
                    While rs2.Read
                        id = rs2.Item("id")
                        ' This is the count as read by the select, before the attempt statement
                        ' below runs.
                        int_attempts = rs2.Item("int_attempts")
                        Log.Information("Begin processing external_sync.id: " & id)
                        Try
                            If sync_debug Then Log.Information("Starting watchdog timer")
                            ' processEntryJalnevex sets this back to True when it finishes, whether
                            ' the entry succeeded or failed.
                            syncStatus = False

                            Dim watch = Stopwatch.StartNew()
                            ' The statement built from id runs on conn3 before the entry is
                            ' processed, so its effect stays even if processing stops partway.
                            Dim sql = IncrementSyncAttemptsSql(id)
                            query = New SqlClient.SqlCommand(sql, conn3)
                            query.ExecuteNonQuery()

                            processEntryJalnevex()

                            ' str_synckey holds the id of the last entry handled. This runs even
                            ' when the entry failed, since processEntryJalnevex catches its own
                            ' exceptions.
                            query = New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = @synckey where id = @configid", conn3)
                            query.Parameters.AddWithValue("@synckey", id)
                            query.Parameters.AddWithValue("@configid", __global__externalSyncConfig.Id)
                            query.ExecuteNonQuery()
                        Catch ex As Exception
                            ' A failure in the attempt update or the config update is only logged,
                            ' and the loop goes on with the next row.
                            Log.Error(ex, ex.ToString)
                        End Try
                    End While

                    Finally
                    ' Closing in Finally frees conn2 even when Read or the loop body throws.
                    rs2.Close()
                    End Try

                    Return
                End If
            Case ExternalSyncType.ImportJalnevexRekylArticle
                'Exportera fakturor

            Case ExternalSyncType.ImportJalnevexContacts
                'Exportera leverantörsfaktura
            Case ExternalSyncType.ImportJalnevexSuppliers
                Dim status As Integer? = __global__externalSyncConfig.Status
                ' updateFlag is True only when Status is 2; then the update text is skipped and
                ' only the insert text is built.
                Dim updateFlag As Boolean = (status = 2)
                ' status.Value throws when Status has no value, and nothing in this method catches
                ' it, so the exception leaves syncHandlerJalnevex.
                Dim adapter As New JalnevexAdapter(dsn, status.Value)
                Dim suppliers As List(Of Dictionary(Of String, String)) = adapter.GetSuppliers

                Dim sql = ""
                Dim updateSql = ""
                For Each supplier As Dictionary(Of String, String) In suppliers

                    Dim rowCount As Integer = 0

                    If Not updateFlag Then
                        updateSql = "update imported_supplier set "

                        ' Only pairs with a non-empty value are written, each as key='value'; for
                        ' example {str_name: "A", str_city: ""} gives "update imported_supplier
                        ' set str_name='A'".
                        updateSql &= Join(supplier.Where(Function(n) n.Value <> "").Select(Function(n) n.Key & "='" & n.Value & "'").ToList.ToArray, " ")

                        Dim query = New SqlClient.SqlCommand(updateSql, conn)
                    End If

                    ' rowCount starts at 0 for each supplier and nothing in the loop changes it,
                    ' so the insert text is built for every supplier.
                    If rowCount = 0 Then
                        sql = "insert into imported_supplier ("
                        sql &= Join(supplier.Keys.ToArray, ", ")
                        sql &= ") values ("
                        ' Keys and Values of one Dictionary enumerate in matching order, so
                        ' columns and values line up; for example int_company "1" and str_name "A"
                        ' give "insert into imported_supplier (int_company, str_name) values ('1',
                        ' 'A')". Values are placed between quotes as they stand.
                        sql &= "'" & Join(supplier.Values.ToArray, "', '") & "'"
                        sql &= ")"

                        Dim query = New SqlClient.SqlCommand(sql, conn)
                    End If

                Next

                Return

            ' This case and the remaining import cases share one pattern: read Status, build an
            ' adapter with it, call one fetch method and return.
            Case ExternalSyncType.ImportJalnevexProfitCentres
                Dim status As Integer? = __global__externalSyncConfig.Status
                Dim updateFlag As Boolean = (status = 2)
                Dim adapter As New JalnevexAdapter(dsn, status.Value)
                Dim TransportTypes = adapter.GetProfitCenters
                Return

            Case ExternalSyncType.ImportJalnevexAccounts
                Dim status As Integer? = __global__externalSyncConfig.Status
                Dim updateFlag As Boolean = (status = 2)
                Dim adapter As New JalnevexAdapter(dsn, status.Value)
                Dim currencies = adapter.GetAccounts
                Return

            Case ExternalSyncType.ImportJalnevexCurrencies
                Dim status As Integer? = __global__externalSyncConfig.Status
                Dim updateFlag As Boolean = (status = 2)
                Dim adapter As New JalnevexAdapter(dsn, status.Value)
                Dim currencies = adapter.GetCurrencies
                Return

            Case ExternalSyncType.ImportJalnevexProjects
                'Exportera projekt
                Dim status As Integer? = __global__externalSyncConfig.Status
                Dim updateFlag As Boolean = (status = 2)
                Dim adapter As New JalnevexAdapter(dsn, status.Value)
                Dim projects = adapter.GetProjects
                Return

        End Select
    End Sub

    Class JalnevexAdapter
        Inherits IntegrationAdapter
        ''' <summary>
        ''' Each adapter opens its own connection object from dsn and keeps the config status passed
        ''' in; both are stored in fields declared by IntegrationAdapter.
        ''' </summary>
        Public Sub New(dsn As String, status As Integer)
            _conn = New SqlClient.SqlConnection(dsn)
            _status = status
        End Sub

        ''' <summary>
        ''' The dictionary keys are the imported_supplier column names that syncHandlerJalnevex
        ''' joins into its insert column list; every value starts as an empty string, which the
        ''' update builder leaves out.
        ''' </summary>
        Public Function GetSuppliers() As List(Of Dictionary(Of String, String))
            Dim res As New List(Of Dictionary(Of String, String))

            Dim x As New Dictionary(Of String, String)
            x.Add("int_company", "")
            x.Add("str_organisation_number", "")
            x.Add("str_bgiro", "")
            x.Add("str_pgiro", "")
            x.Add("str_telephone", "")
            x.Add("str_telephone2", "")
            x.Add("str_number", "")
            x.Add("str_name", "")
            x.Add("str_our_customer_number", "")
            x.Add("time_created", "")
            x.Add("time_modified", "")
            x.Add("str_mailing_address", "")
            x.Add("str_zipcode", "")
            x.Add("str_city", "")
            x.Add("str_code_of_terms_of_payment", "")
            x.Add("int_ocr_supplier", "")
            x.Add("str_document", "")
            x.Add("str_mailing_address2", "")
            x.Add("str_www", "")
            x.Add("str_email", "")
            x.Add("str_preacct", "")
            x.Add("int_nodelete", "")
            x.Add("str_termsofpayment", "")
            x.Add("int_inactive", "")

            Return res
        End Function

        ''' <summary>
        ''' Same pattern as GetSuppliers: one dictionary whose keys are account column names and
        ''' whose values are empty strings.
        ''' </summary>
        Public Function GetAccounts() As List(Of Dictionary(Of String, String))
            Dim res As New List(Of Dictionary(Of String, String))

            Dim item As New Dictionary(Of String, String)
            item.Add("int_company", "")
            item.Add("str_number", "")
            item.Add("str_text", "")
            item.Add("time_created", "")
            item.Add("time_modified", "")
            item.Add("int_projectallowed", "")
            item.Add("int_profitcentreallowed", "")
            item.Add("int_nodelete", "")

            Return res
        End Function


        Public Function GetProfitCenters() As List(Of Dictionary(Of String, String))
            Dim res As New List(Of Dictionary(Of String, String))

            Dim item As New Dictionary(Of String, String)
            item.Add("int_company", "")
            item.Add("str_code", "")
            item.Add("str_name", "")
            item.Add("time_created", "")
            item.Add("time_modified", "")
            item.Add("int_nodelete", "")

            Return res
        End Function

        Public Function GetCurrencies() As List(Of Dictionary(Of String, String))
            Dim res As New List(Of Dictionary(Of String, String))

            Dim item As New Dictionary(Of String, String)
            item.Add("int_company", "")
            item.Add("str_code", "")
            item.Add("time_created", "")
            item.Add("time_modified", "")
            item.Add("int_nodelete", "")

            Return res
        End Function

        ''' <summary>
        ''' Project dates are kept as str_ fields, so they travel as plain strings like every other
        ''' value in these dictionaries.
        ''' </summary>
        Public Function GetProjects() As List(Of Dictionary(Of String, String))
            Dim res As New List(Of Dictionary(Of String, String))

            Dim item As New Dictionary(Of String, String)
            item.Add("int_company", "")
            item.Add("str_code_of_project", "")
            item.Add("str_name", "")
            item.Add("str_date_of_beginning", "")
            item.Add("str_date_of_end", "")
            item.Add("str_date_of_closure", "")
            item.Add("str_responsible_of_project", "")
            item.Add("str_customer_number", "")
            item.Add("str_customer_name", "")
            item.Add("str_our_order_number", "")
            item.Add("str_customer_order_number", "")
            item.Add("str_customer_reference_name", "")
            item.Add("str_telephone", "")
            item.Add("str_fax", "")
            item.Add("str_note_about_workplace", "")
            item.Add("str_note_about_workplace2", "")
            item.Add("str_note1", "")
            item.Add("str_note2", "")
            item.Add("str_note3", "")
            item.Add("str_note4", "")
            item.Add("str_chart_of_accounts_type", "")
            item.Add("int_closed", "")
            item.Add("time_created", "")
            item.Add("time_modified", "")
            item.Add("int_nodelete", "")

            Return res
        End Function

        ''' <summary>
        ''' Reads the entry id from rs2, so it must be called while processEntryJalnevex's row is
        ''' current.
        ''' </summary>
        Public Function ExportSupplierInvoice(data As String, exportFolder As String) As Boolean

            Dim xmlDoc As New Xml.XmlDocument
            ' data is inner content only. Wrapping it gives the document one root, so several
            ' sibling elements are accepted. Malformed XML throws, and processEntryJalnevex records
            ' that as the entry's error.
            xmlDoc.LoadXml("<supplier_invoice>" & data & "</supplier_invoice>")

            ' The file name joins the folder, "supplierinvoice", the entry id and a timestamp
            ' whose escaped dots are literal. The hh pattern is the 12-hour clock, so for id 42 at
            ' 14:05:09.1234 the name ends in "supplierinvoice.42.<date>.020509.1234.xml".
            ' XmlDocument.Save overwrites a file that already has that name.
            Dim filename = exportFolder & "\supplierinvoice." & rs2.Item("id") & "." & DateTime.Now.ToString("yyyyMMdd\.hhmmss\.ffff") & ".xml"
            xmlDoc.Save(filename)

        End Function
        ''' <summary>
        ''' Same steps as ExportSupplierInvoice with an invoice root element and file prefix;
        ''' malformed data throws in the same way and is recorded by processEntryJalnevex.
        ''' </summary>
        Public Function ExportInvoice(data As String, exportFolder As String) As Boolean

            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.LoadXml("<invoice>" & data & "</invoice>")

            Dim filename = exportFolder & "\invoice." & rs2.Item("id") & "." & DateTime.Now.ToString("yyyyMMdd\.hhmmss\.ffff") & ".xml"
            xmlDoc.Save(filename)

        End Function
    End Class

End Module

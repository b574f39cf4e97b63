' Processes one queued external_sync row against Fortnox and records the outcome locally.
' processEntryFortnox reads the current row from the shared rs2 record, picks an export routine by
' int_objecttype, then writes the returned document number back to preinvoice or supplierinvoice
' and stamps the external_sync row through conn3. initSync chooses the start time for an
' incremental sync and, on resync, first clears the company's rows from the target table.
' ExportVehicleVoucher posts voucher rows and hands back the voucher number through its ByRef
' argument. Small helpers trim project text and build the message for article numbers that end
' with a period.
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Util
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.Entities
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox
Imports Serilog

Partial Module MelroroFortnox3
    Friend Const FortnoxProjectCommentMaxLength = 512
    ''' <summary>
    ''' Nothing becomes an empty string; otherwise Left keeps at most 512 characters, so a
    ''' 600-character comment returns its first 512 and a shorter one comes back unchanged.
    ''' </summary>
    Friend Function FortnoxProjectComment(comment As String) As String
        If comment Is Nothing Then
            Return ""
        End If
        Return Left(comment, FortnoxProjectCommentMaxLength)
    End Function
    ''' <summary>
    ''' Same pattern as the comment helper, capped at FortnoxProjectLeaderMaxLength instead.
    ''' </summary>
    Friend Function FortnoxProjectLeader(name As String) As String
        If name Is Nothing Then
            Return ""
        End If
        Return Left(name, FortnoxProjectLeaderMaxLength)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is nothing to report, so callers can test the result for Nothing
    ''' before showing it.
    ''' </summary>
    Friend Function FortnoxArticleNumberError(articleNumbers As IEnumerable(Of String)) As String
        If articleNumbers Is Nothing Then
            Return Nothing
        End If

        ' Null and empty entries are skipped and the trailing-period test is ordinal; for {"A1.",
        ' "B2", ""} only "'A1.'" is kept, quoted for the message.
        Dim badNumbers = articleNumbers _
            .Where(Function(number) Not String.IsNullOrEmpty(number) AndAlso number.EndsWith(".", StringComparison.Ordinal)) _
            .Select(Function(number) $"'{number}'") _
            .ToArray()

        If badNumbers.Length = 0 Then
            Return Nothing
        End If

        Return $"Artikelnummer som slutar med punkt kan inte importeras från Fortnox: {String.Join(", ", badNumbers)}. Ändra artikelnumret i Fortnox."
    End Function

    ''' <summary>
    ''' Start time by priority: resync gives 1970-01-01, otherwise Sync, then LastRun, then Created
    ''' minus 30 minutes, else 1970-01-01.
    ''' </summary>
    Private Function initSync(resync As Boolean, table As String) As Date
        If resync = True Then
            Serilog.Log.Information("resync")
            ' Assigning to the function name sets the result without returning, so the delete
            ' below still runs.
            initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
            ' The article table is never cleared; other tables lose this company's rows unless
            ' int_nodelete is set to a non-zero value.
            If Not table = "article" Then
                Dim cmd2 As SqlClient.SqlCommand
                cmd2 = New SqlClient.SqlCommand("DELETE FROM " + table + " WHERE isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
                cmd2.ExecuteNonQuery()
            End If
        ElseIf Not __global__externalSyncConfig.Sync Is Nothing Then
            Return __global__externalSyncConfig.Sync
        ElseIf Not __global__externalSyncConfig.LastRun Is Nothing Then
            Return __global__externalSyncConfig.LastRun
        ElseIf Not __global__externalSyncConfig.Created Is Nothing Then
            ' Starts 30 minutes before creation, e.g. Created 10:00 gives 09:30.
            Return __global__externalSyncConfig.Created.Value.AddMinutes(-30)
        Else
            initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
        End If
    End Function

    ''' <summary>
    ''' Same logic as the overload above, but it reads the passed config instead of the global one.
    ''' </summary>
    Private Function initSync(externalSyncConfig As ExternalSyncConfig, resync As Boolean, table As String) As Date
        If resync = True Then
            Serilog.Log.Information("resync")
            initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
            If Not table = "article" Then
                Dim cmd2 As SqlClient.SqlCommand
                ' A missing company becomes 0 here, so the delete then targets rows with
                ' int_company = 0.
                cmd2 = New SqlClient.SqlCommand("DELETE FROM " + table + " WHERE isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company.GetValueOrDefault(0), conn2)
                cmd2.ExecuteNonQuery()
            End If
        ElseIf Not externalSyncConfig.Sync Is Nothing Then
            Return externalSyncConfig.Sync
        ElseIf Not externalSyncConfig.LastRun Is Nothing Then
            Return externalSyncConfig.LastRun
        ElseIf Not externalSyncConfig.Created Is Nothing Then
            Return externalSyncConfig.Created.Value.AddMinutes(-30)
        Else
            initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
        End If
    End Function
    Public Sub processEntryFortnox(externalSyncConfig As ExternalSyncConfig)
        Dim str_debugdata As String = ""
        Dim writebackvalue As Integer
        Try
            If sync_debug Then Serilog.Log.Information("Entering processEntryFortnox")

            ' int_objecttype picks the export; codes not listed do nothing, yet the row is still
            ' marked completed below.
            Select Case rs2("int_objecttype")
                Case 0
                    str_debugdata = ExportCustomer(externalSyncConfig, str_debugdata)
                Case 1
                    str_debugdata = ExportProject(externalSyncConfig, str_debugdata)
                Case 2
                    Dim accrualAmount As String = ""
                    ' writebackvalue comes back ByRef with the Fortnox document number, and
                    ' accrualAmount is filled for the accrual post.
                    str_debugdata = ExportInvoice(externalSyncConfig, str_debugdata, writebackvalue, accrualAmount)
                    ' An Integer used as a condition is true when non-zero, so the accrual post is
                    ' created only once a document number exists.
                    If writebackvalue Then
                        CreateiInvoiceAccrualSyncPost(writebackvalue, externalSyncConfig, accrualAmount)
                    End If
                    If externalSyncConfig.Parameter14 <> "2" Then  'Parameter = 2 then we do not upload attachments to supplierinvoice
                        Try
                            Dim uploadedAttachments = HandleAttachmentToInvoice(writebackvalue, externalSyncConfig)
                            If uploadedAttachments.Count <> 0 Then
                                str_debugdata &= String.Format("{0} Uploaded supplierinvoice files: {1} {2}", vbCrLf, vbCrLf, Join(uploadedAttachments.ToArray, vbCrLf))
                            End If
                        Catch ex As CustomFortnoxExportInvoiceException
                            Serilog.Log.Error(ex, "Failed processing attach files to preinvoice on external_sync.id: " & id)
                            ' Rethrown so the outer handler records the error and the document
                            ' number on the preinvoice.
                            Throw New CustomFortnoxExportInvoiceException(ex.Message, ex.InvoiceExportError, ex.ExternalSyncError, ex.DocumentNo)
                        Catch ex As System.Exception
                            Serilog.Log.Error(ex, "Failed processing attach files to preinvoice on external_sync.id: " & id)
                            ' Wraps other failures and carries writebackvalue as DocumentNo, so
                            ' the already created invoice number still reaches the preinvoice.
                            Throw New CustomFortnoxExportInvoiceException($"{ex.Message} {ex.InnerException?.Message}", $"Failed to attach files to invoice", "", writebackvalue)
                        End Try
                    End If
                Case 3
                    str_debugdata = ExportSupplierinvoice(externalSyncConfig, str_debugdata, writebackvalue)
                Case 6
                    ' ExportAccrual takes no arguments, so nothing is added to the debug text for
                    ' this type.
                    ExportAccrual()
                Case 4
                    ' The export's return value is used as the writeback number and str_debugdata
                    ' is left unchanged.
                    writebackvalue = ExportSupplier(externalSyncConfig, str_debugdata)
                Case 8 'Tidredovisning
                    ' Reads the global config, not the parameter; Parameter12 wins over
                    ' Parameter13, and when neither is "1" no export happens.
                    If __global__externalSyncConfig.Parameter12 = "1" Then
                        str_debugdata = ExportTimereport(externalSyncConfig, str_debugdata, writebackvalue)
                    ElseIf __global__externalSyncConfig.Parameter13 = "1" Then
                        str_debugdata = CreateVehicleVoucher(externalSyncConfig, str_debugdata, writebackvalue)
                    End If
                Case 20 'InvoiceAccrual
                    str_debugdata = ExportInvoiceAccrual(externalSyncConfig, str_debugdata)
            End Select

            ' Writeback runs only when the queue row names a source record.
            If Not IsDBNull(rs2("int_writebackid")) Then
                Select Case rs2("int_objecttype")
                    Case 2
                        query = New SqlClient.SqlCommand("update preinvoice set int_documentno = " & writebackvalue & ", str_exporterror = '' where id = " & rs2("int_writebackid"), conn3)
                        query.ExecuteNonQuery()
                    Case 3
                        Dim updateSql As String = ""
                        ' An int_status of 3 in the queued data is stored again as 3 together with
                        ' the document number.
                        If nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(3) Then 'Hantera avister.
                            updateSql = "update supplierinvoice set int_status = " & 3 & ", int_documentno = " & writebackvalue & ", str_exporterror = '' where id = " & rs2("int_writebackid")
                        Else
                            updateSql = "update supplierinvoice set int_documentno = " & writebackvalue & ", str_exporterror = '' where id = " & rs2("int_writebackid")
                        End If
                        query = New SqlClient.SqlCommand(updateSql, conn3)
                        query.ExecuteNonQuery()
                    Case 20 'InvoiceAccrual
                        query = New SqlClient.SqlCommand("update preinvoice set str_exporterror = '' where id = " & rs2("int_writebackid"), conn3)
                        query.ExecuteNonQuery()

                    Case 1 'Projekt
                        'Ingen writeback hantereas i processfunktionen nu.
                End Select
            End If
            Serilog.Log.Information("Completed processing external_sync.id: " & id)
            ' Single quotes are doubled so the debug text can sit inside the SQL literal.
            query = New SqlClient.SqlCommand("update external_sync set time_completed = getdate(), str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id, conn3)
            query.ExecuteNonQuery()
            If sync_debug Then Serilog.Log.Information("Completed processEntry")
        Catch ex As CustomFortnoxExportInvoiceException
            Serilog.Log.Error(ex, "Failed processing post method to preinvoice on external_sync.id: " & id)
            Try
                Dim human_readable_error As String = String.Format("{0} {1}", ex.Message, ex.ExternalSyncError)
                query = New SqlClient.SqlCommand("update external_sync set str_error = '" & toSQLstr(human_readable_error) & "', str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id, conn3)
                query.ExecuteNonQuery()

                If Not IsDBNull(rs2("int_writebackid")) Then
                    Select Case rs2("int_objecttype")
                        Case 2
                            ' The export error is cut to 255 characters before it is stored.
                            query = New SqlClient.SqlCommand("update preinvoice set int_documentno = " & ex.DocumentNo & ", str_exporterror = '" & toSQLstr(Left(ex.InvoiceExportError, 255)) & "' where id = " & rs2("int_writebackid"), conn3)
                            query.ExecuteNonQuery()
                    End Select
                End If
            Catch ex2 As System.Exception
                Serilog.Log.Error(ex2, ex2.ToString)
            End Try
            Serilog.Log.Information("Completed processing external_sync.id with error on: " & id)
            ' The row is marked completed even though it failed.
            query = New SqlClient.SqlCommand("update external_sync set time_completed = getdate(), str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id, conn3)
            query.ExecuteNonQuery()
            If sync_debug Then Serilog.Log.Information("Completed processEntry")
        Catch ex As System.Exception
            Serilog.Log.Error(ex, "Aborted processing external_sync.id: " & id)
            Try
                query = New SqlClient.SqlCommand("update external_sync set str_error = '" & toSQLstr(Err.Description) & "', str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id, conn3)
                query.ExecuteNonQuery()
                ' Both sides of And are evaluated, since And does not short-circuit.
                If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 2 Then 'Invoice from Preinvoice
                    Serilog.Log.Information("Setting exporterror on preinvoice with id " & rs2("int_writebackid"))
                    query = New SqlClient.SqlCommand("update preinvoice set str_exporterror = '" & toSQLstr(Left(Err.Description, 255)) & "' where id = " & rs2("int_writebackid"), conn3)
                    query.ExecuteNonQuery()
                End If

                ' InvoiceAccrual rows write their error onto the preinvoice just like invoice
                ' rows.
                If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 20 Then 'Invoice from Preinvoice
                    Serilog.Log.Information("Setting exporterror on preinvoice with id " & rs2("int_writebackid"))
                    Dim exportError As String = Err.Description
                    query = New SqlClient.SqlCommand("update preinvoice set str_exporterror = '" & toSQLstr(Left(exportError, 255)) & "' where id = " & rs2("int_writebackid"), conn3)
                    query.ExecuteNonQuery()
                End If

                If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 3 Then
                    Serilog.Log.Information("Setting exporterror and status on supplierinvoice with id " & rs2("int_writebackid"))
                    'Att oanvända fält används för status.
                    query = New SqlClient.SqlCommand("update supplierinvoice set str_exporterror = '" & toSQLstr(Left(Err.Description, 255)) & "', int_status = (case when int_status = " & 2 & " and isnull(int_documentno, 0) = 0 then " & 1 & " when int_status = " & 3 & " then " & 6 & " else int_status end) where id = " & rs2("int_writebackid"), conn3)
                    query.ExecuteNonQuery()
                End If
            Catch execss3 As System.Exception
                Serilog.Log.Error(execss3, execss3.ToString)
            End Try
        End Try
        ' Runs after success and after both error paths alike.
        syncStatus = True
    End Sub

    ''' <summary>
    ''' Has no declared return type, so it returns Object holding the debug string.
    ''' </summary>
    Private Function ExportVehicleVoucher(voucherRows As List(Of VoucherRow), voucher As Voucher, externalSyncConfig As ExternalSyncConfig, ByRef writebackvalue As Integer, str_debugdata As String)
        ' Credentials come from the global config, not from the externalSyncConfig argument.
        SetConnectionCredentials(__global__externalSyncConfig)
        Dim voucherService = New VoucherConnector()
        voucherService.RequestXml = True
        voucherService.ResponseXml = True
        ' With no rows, Fortnox is not called and writebackvalue is left untouched.
        If voucherRows.Count > 0 Then
            voucher.VoucherRows = voucherRows
            Dim createdVoucher As Entities.Voucher
            Try
                createdVoucher = voucherService.Create(voucher)
            Catch ex As Exception
                ' The failure is passed to HandleSynkException before the exception is rethrown,
                ' so the caller's catch still sees it.
                Dim error_message As String = $"ERROR on Fortnox 3 externalSyncObjecttypeTimereport with error: {ex.Message}, {ex.InnerException?.Message} {ex.StackTrace}"
                HandleSynkException(externalSyncConfig, error_message)
                Throw New Exception(error_message)
            End Try
            ' HasError is checked after a call that did not throw, since the connector can report
            ' errors without an exception.
            If voucherService.HasError Then
                Dim error_message As String = $"ERROR FN3 voucher export {voucherService.Error.Code.ToString} : {voucherService.Error.Message.ToString} : {str_debugdata}"
                HandleSynkException(externalSyncConfig, error_message)
                Throw New Exception(error_message)
            Else
                ' The voucher number is converted to Integer for the writeback.
                writebackvalue = CInt(createdVoucher.VoucherNumber)
            End If
        Else
            ' str_debugdata is ByVal, so this note reaches the caller only through the return
            ' value.
            str_debugdata = str_debugdata & vbNewLine & "NO LINES WITH COST OR NO MATCHING RULES, SKIPPING"
        End If

        Return str_debugdata
    End Function

End Module

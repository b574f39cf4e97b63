' Exports the current sync row, read from the shared rs2 record, to Fortnox through the API
' library connectors and writes the Fortnox result back into that external_sync row over conn3.
' Each export first calls SetConnectionCredentials with the global sync config and only then
' creates its connector. It builds an entity from named fields of the row's str_data and creates
' it; an exception or a connector error becomes a HandleSynkException call followed by a thrown
' exception. Timereports become reversing and posting vouchers whose cost centres come from a
' timereportvoucher_condition rule, suppliers become supplier records, and the accrual path parses
' the row data into an XDocument.
Imports System.Data.SqlClient

Partial Module MelroroFortnox3
    ''' <summary>
    ''' Turns a change in a timereport's invoiced status or project into up to two vouchers, one
    ''' reversing the old posting and one posting the new, then stores the last created voucher
    ''' number in str_updateid and returns the accumulated debug text.
    ''' </summary>
    Private Function ExportTimereport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig, str_debugdata As String, ByRef writebackvalue As Integer) As String
        ' Stays 0 when no voucher is created, and 0 is then what gets written to str_updateid.
        writebackvalue = 0

        SetConnectionCredentials(__global__externalSyncConfig)

        Dim voucherConnector As New ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors.VoucherConnector
        voucherConnector.RequestXml = True
        voucherConnector.ResponseXml = True

        If sync_debug Then
            Serilog.Log.Information("Entry type is TIMEREPORT")
        End If

        ' Key is the sign multiplier applied to every amount (-1 reverses a posting, 1 posts),
        ' value is the project the voucher rows are booked on.
        Dim dicCorrection As New Dictionary(Of Integer, String)

        ' An entry whose status and project are both unchanged yields no corrections, so nothing
        ' is sent and str_updateid is set to 0.
        If (MelroroCommon.toSQLint(nodeContent(rs2.Item("str_data"), "int_status_previous", "")) <> toSQLint(nodeContent(rs2.Item("str_data"), "int_status", "")) Or nodeContent(rs2.Item("str_data"), "str_project_previous", "") <> nodeContent(rs2.Item("str_data"), "str_project", "")) Then
            ' Both branches store the same reversal, so any entry previously at status 1 gets a -1
            ' on the previous project. Example: status 1 to 1 with project A to B gives -1 for A
            ' and 1 for B; status 0 to 1 gives only 1; status 1 to 0 gives only -1.
            If toSQLint(nodeContent(rs2.Item("str_data"), "int_status_previous", "")) = 1 And toSQLint(nodeContent(rs2.Item("str_data"), "int_status", "")) <> 1 Then
                ' If previous was invoiced and new entry is not invoiced...
                dicCorrection(-1) = nodeContent(rs2.Item("str_data"), "str_project_previous", "")

            ElseIf toSQLint(nodeContent(rs2.Item("str_data"), "int_status_previous", "")) = 1 And toSQLint(nodeContent(rs2.Item("str_data"), "int_status", "")) = 1 Then
                ' If both previous and new entry is invoiced...
                dicCorrection(-1) = nodeContent(rs2.Item("str_data"), "str_project_previous", "")

            End If

            If toSQLint(nodeContent(rs2.Item("str_data"), "int_status", "")) = 1 Then
                ' If new entry is invoiced...
                dicCorrection(1) = nodeContent(rs2.Item("str_data"), "str_project", "")
            End If
        End If

        ' Each correction produces its own voucher, so writebackvalue ends up holding the number
        ' of the last voucher created in this loop.
        For Each kvp As KeyValuePair(Of Integer, String) In dicCorrection
            Dim debuglist As New List(Of String)

            Dim multiplier As Integer = kvp.Key
            debuglist.Add(IIf(multiplier = 1, "PLUS POST", "MINUS POST"))

            Dim project As String = kvp.Value

            Dim voucher As New ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.Voucher
            voucher.Description = "Tidrapport " & nodeContent(rs2.Item("str_data"), "id", "") & ", " & nodeContent(rs2.Item("str_data"), "str_salesman", "")
            debuglist.Add("Description: " & voucher.Description)
            voucher.TransactionDate = nodeContent(rs2.Item("str_data"), "time_date", "")
            debuglist.Add("TransactionDate: " & voucher.TransactionDate)
            ' The voucher series is taken from Parameter11 of the global sync config.
            voucher.VoucherSeries = __global__externalSyncConfig.Parameter11
            debuglist.Add("VoucherSeries: " & voucher.VoucherSeries)

            Dim vouchRows As New List(Of ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.VoucherRow)
            ' A NULL column in a condition row matches any value. The order by puts null
            ' columns last, so among matching rules one that matches a column is taken over one
            ' with NULL there.
            Dim ruleReader As SqlDataReader = New SqlClient.SqlCommand("select top 1 str_profitcentre_debit, str_profitcentre_credit " & vbCrLf &
                                        "from timereportvoucher_condition with(nolock) " & vbCrLf &
                                        "where (" & vbCrLf &
                                        "int_workorder_office = " & toSQLint(nodeContent(rs2.Item("str_data"), "int_office", "")) & " " & vbCrLf &
                                        "or int_workorder_office is null " & vbCrLf &
                                        ") and (" & vbCrLf &
                                        "int_workorder_project1 = " & toSQLint(nodeContent(rs2.Item("str_data"), "int_project1", "")) & " " & vbCrLf &
                                        "or int_workorder_project1 is null " & vbCrLf &
                                        ") and (" & vbCrLf &
                                        "int_workorder_ordertype = " & toSQLint(nodeContent(rs2.Item("str_data"), "int_ordertype", "")) & " " & vbCrLf &
                                        "or int_workorder_ordertype is null " & vbCrLf &
                                        ") and (" & vbCrLf &
                                        "int_salesman_office = " & toSQLint(nodeContent(rs2.Item("str_data"), "int_salesman_office", "")) & " " & vbCrLf &
                                        "or int_salesman_office is null " & vbCrLf &
                                        ") and (" & vbCrLf &
                                        "int_salesman_category = " & toSQLint(nodeContent(rs2.Item("str_data"), "int_salesman_category", "")) & " " & vbCrLf &
                                        "or int_salesman_category is null " & vbCrLf &
                                        ") " & vbCrLf &
                                        "order by case when int_workorder_office is null then 1 else 0 end, case when int_workorder_project1 is null then 1 else 0 end, case when int_workorder_ordertype is null then 1 else 0 end, case when int_salesman_office is null then 1 else 0 end, case when int_salesman_category is null then 1 else 0 end", conn3).ExecuteReader()

            Try
            ' With no matching condition row no voucher rows are built, and the voucher is skipped
            ' with the NO MATCHING RULES note.
            If ruleReader.Read() Then
                ' Runs once per "<row>" occurrence in str_data, addressing each row by index
                ' starting at 0.
                For ii As Object = 0 To occurrences(rs2.Item("str_data"), "<row>") - 1

                    ' A row lacking either the account or the counteraccount contributes nothing.
                    If nodeContent(rs2.Item("str_data"), "row[" & ii & "]/str_voucher_account", "") <> "" And nodeContent(rs2.Item("str_data"), "row[" & ii & "]/str_voucher_counteraccount", "") <> "" Then
                        ' Dots are turned into commas before parsing with the current culture, so
                        ' the value parses as intended only where the comma is the decimal
                        ' separator; empty text makes Double.Parse throw.
                        Dim pricebuy As Double = Double.Parse(Replace(nodeContent(rs2.Item("str_data"), "row[" & ii & "]/dec_pricebuy", ""), ".", ","))
                        Dim quantity As Double = Double.Parse(Replace(nodeContent(rs2.Item("str_data"), "row[" & ii & "]/dec_quantity", ""), ".", ","))

                        ' Rows with zero cost are skipped, so they never produce a zero-amount
                        ' voucher line.
                        If quantity * pricebuy <> 0 Then
                            ' Every costed row yields a balancing pair: the debit pass books the
                            ' account and the credit pass the counteraccount with the opposite
                            ' sign.
                            For Each type In {"debit", "credit"}
                                debuglist.Add("ROW START")

                                Dim vouchRow As New ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.VoucherRow
                                vouchRow.Account = nodeContent(rs2.Item("str_data"), "row[" & ii & "]/" & IIf(type = "debit", "str_voucher_account", "str_voucher_counteraccount"), "")
                                debuglist.Add("Account: " & vouchRow.Account)
                                vouchRow.TransactionInformation = nodeContent(rs2.Item("str_data"), "row[" & ii & "]/str_name", "")
                                debuglist.Add("TransactionInformation: " & vouchRow.TransactionInformation)

                                ' Example: multiplier -1, debit pass, quantity 2, pricebuy 100
                                ' gives -200, so the account row gets Credit 200 and the
                                ' counteraccount row (sign flipped to +200) gets Debit 200.
                                Dim amount = multiplier * IIf(type = "debit", 1, -1) * quantity * pricebuy

                                If amount > 0 Then
                                    ' The amount is turned back into text with a dot as decimal
                                    ' separator, undoing the comma swap used for parsing.
                                    vouchRow.Debit = Replace(CType(Math.Abs(amount), String), ",", ".")
                                    vouchRow.Credit = CType(0, String)
                                Else
                                    vouchRow.Debit = CType(0, String)
                                    vouchRow.Credit = Replace(CType(Math.Abs(amount), String), ",", ".")
                                End If
                                debuglist.Add("Debit: " & vouchRow.Debit)
                                debuglist.Add("Credit: " & vouchRow.Credit)

                                ' Only the debit pass row carries the project; both passes take
                                ' their cost centre from the matched rule row.
                                If type = "debit" Then
                                    vouchRow.CostCenter = CType(ruleReader("str_profitcentre_debit"), String)
                                    debuglist.Add("CostCenter: " & vouchRow.CostCenter)
                                    vouchRow.Project = project
                                    debuglist.Add("Project: " & vouchRow.Project)
                                Else
                                    vouchRow.CostCenter = CType(ruleReader("str_profitcentre_credit"), String)
                                    debuglist.Add("CostCenter: " & vouchRow.CostCenter)
                                End If

                                vouchRows.Add(vouchRow)
                                debuglist.Add("ROW END")
                            Next

                        End If
                    End If
                Next
            End If

            Finally
                ' The reader must be closed before conn3 runs another command, such as the next
                ' rule lookup or the str_updateid update, since a connection without MARS allows
                ' only one open reader.
                ruleReader.Close()
            End Try

            ' str_debugdata is passed by value, so this text reaches the caller only through the
            ' return value; it is also embedded in the connector error message below.
            str_debugdata &= Join(debuglist.ToArray(), vbCrLf)

            If vouchRows.Count > 0 Then
                voucher.VoucherRows = vouchRows

                Dim resultVoucher As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.Voucher
                ' A failed Create is reported through HandleSynkException and rethrown, which
                ' stops the export before str_updateid is written.
                Try
                    resultVoucher = voucherConnector.Create(voucher)
                Catch ex As Exception
                    Dim str_errormessage As String = String.Format("ERROR on Fortnox 3 externalSyncObjecttypeTimereport with error: {0}, {1} {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                    HandleSynkException(externalSyncConfig, str_errormessage)
                    Throw New Exception(str_errormessage)
                End Try

                ' A connector that returns without throwing can still report an error, which is
                ' handled the same way as an exception.
                If voucherConnector.HasError Then
                    Dim str_errormessage As String = String.Format("ERROR FN3 voucher export {0} : {1} : {2}", voucherConnector.Error.Code.ToString(), voucherConnector.Error.Message.ToString(), str_debugdata)
                    HandleSynkException(externalSyncConfig, str_errormessage)
                    Throw New Exception(str_errormessage)
                Else
                    writebackvalue = CType(resultVoucher.VoucherNumber, Integer)
                End If
            Else
                str_debugdata &= vbCrLf & "NO LINES WITH COST OR NO MATCHING RULES, SKIPPING"
            End If
        Next

        ' Runs after all corrections, including when none were sent, in which case it writes 0.
        query = New SqlClient.SqlCommand("update external_sync set str_updateid = " & writebackvalue & " where id = " & rs2.Item("id"), conn3)
        query.ExecuteNonQuery()

        Return str_debugdata
    End Function

    ''' <summary>
    ''' Creates a Fortnox supplier from the row's supplier fields, then stores the returned supplier
    ''' number as int_writebackid on the external_sync row and returns it.
    ''' </summary>
    Private Function ExportSupplier(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig, str_debugdata As String) As Integer
        SetConnectionCredentials(__global__externalSyncConfig)

        Dim connector As New ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors.SupplierConnector
        connector.RequestXml = True
        connector.ResponseXml = True

        Dim str_id As String = nodeContent(rs2.Item("str_data"), "str_number", "")

        Dim client As New ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.Supplier
        ' str_number is used both as the supplier number and, below, as the organisation number.
        client.SupplierNumber = str_id
        client.Name = nodeContent(rs2.Item("str_data"), "str_name", "")
        client.BG = nodeContent(rs2.Item("str_data"), "str_bgiro", "")
        client.PG = nodeContent(rs2.Item("str_data"), "str_pgiro", "")
        client.Phone1 = nodeContent(rs2.Item("str_data"), "str_telephone", "")
        client.Phone2 = nodeContent(rs2.Item("str_data"), "str_telephone2", "")
        client.OrganisationNumber = nodeContent(rs2.Item("str_data"), "str_number", "")
        client.VisitingAddress = nodeContent(rs2.Item("str_data"), "str_mailing_address", "")
        client.ZipCode = nodeContent(rs2.Item("str_data"), "str_zipcode", "")
        client.City = nodeContent(rs2.Item("str_data"), "str_city", "")
        client.WWW = nodeContent(rs2.Item("str_data"), "str_www", "")
        client.Email = nodeContent(rs2.Item("str_data"), "str_email", "")

        Dim resultclient As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.Supplier
        Try
            resultclient = connector.Create(client)
        Catch ex As Exception
            ' The message is built from connector.Error rather than from the caught exception.
            Dim str_errormessage As String = "ERROR/WARNING with code " & connector.Error.Code & " (type response) Fortnox 3 export externalSyncObjecttypeSupplier: " & connector.Error.Message
            HandleSynkException(externalSyncConfig, str_errormessage)
            Throw New Exception(str_errormessage)
        End Try

        If connector.HasError Then
            Dim str_errormessage As String = String.Format("ERROR FN3 supplier insert/update {0} : {1} : {2}", connector.Error.Code.ToString(), connector.Error.Message.ToString(), str_debugdata)
            HandleSynkException(externalSyncConfig, str_errormessage)
            Throw New Exception(str_errormessage)
        End If

        ' The returned supplier number is trimmed and converted to Integer; text that is not
        ' numeric makes CType throw before anything is written back.
        Dim intWriteBackId = CType(resultclient.SupplierNumber.Trim(), Integer)

        query = New SqlClient.SqlCommand("update external_sync set int_writebackid = " & intWriteBackId & " where id = " & rs2.Item("id"), conn3)
        query.ExecuteNonQuery()

        Return intWriteBackId
    End Function


    ''' <summary>
    ''' Reads the accrual fields from the current row's data after setting the connection
    ''' credentials.
    ''' </summary>
    Private Sub ExportAccrual()

        Serilog.Log.Information("Enter Accrual export")

        SetConnectionCredentials(__global__externalSyncConfig)

        Dim xmlVoucherContent = rs2.Item("str_data")
        ' The row data is wrapped in a syncdata root so that several top-level elements parse as a
        ' single XML document.
        Dim xmlVoucherDOM As XDocument = XDocument.Parse(String.Format("<syncdata>{0}</syncdata>", xmlVoucherContent))

        ' Descendants with an empty namespace matches only unqualified element names, at any depth
        ' under the wrapper root.
        Dim time_acrual_start_date = xmlVoucherDOM.Descendants(XName.Get("time_acrual_start_date", ""))
        Dim int_accrual_months = xmlVoucherDOM.Descendants(XName.Get("int_accrual_months", ""))
        Dim str_accrual_counter_account = xmlVoucherDOM.Descendants(XName.Get("str_accrual_counter_account", ""))

        Dim rowvoucheraccount = xmlVoucherDOM.Descendants(XName.Get("int_rownumber", ""))
        Dim invoicenbr = xmlVoucherDOM.Descendants(XName.Get("str_invoice_number", ""))

    End Sub
End Module

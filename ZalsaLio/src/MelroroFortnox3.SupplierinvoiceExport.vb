' Exports one supplier invoice record to Fortnox through the API library connectors: it creates,
' updates or cancels the invoice, and can also book it, attach its PDF and create an accrual. The
' record is read from the current row of the module's rs2 result set, from its columns and from
' the XML held in str_data. Control runs in order: an optional locked-period check, then the
' invoice header and rows, then the accrual head and rows, then the remote create/update/cancel
' call. After that come the local write-backs, the accrual, the PDF upload, bookkeeping and a
' final error check that sets writebackvalue. Module-level state is shared throughout: rs2, conn3,
' query, TEMP_FOLDER, sync_debug and MelroroCommon.externalSyncConfig. SetConnectionCredentials
' runs before any connector is created.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports ZalsaLio.ExternalSync.encoding
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Returns the incoming str_debugdata with this export's debug text appended. writebackvalue is
    ''' set only when the final error check passes; if the record matches none of the export
    ''' branches, both are returned untouched.
    ''' </summary>
    Private Function ExportSupplierinvoice(externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig, str_debugdata As String, ByRef writebackvalue As Integer) As String
        ' The parsed root is used only later, to build the invoice comments when Parameter15 is
        ' not "1".
        Dim xmlRoot As XElement = ParseSyncData()

        ' Credentials and Parameter4, 5, 9 and 10 come from MelroroCommon.externalSyncConfig.
        ' Parameter15 and error reporting use the externalSyncConfig argument.
        Call SetConnectionCredentials(MelroroCommon.externalSyncConfig)

        ' sync_debug is a module flag that adds extra trace logging.
        If sync_debug Then
            Serilog.Log.Information("Entry type is SUPPLIERINVOICE")
        End If

        ' debugData collects the header, row and accrual lines. They go into exception messages
        ' and into the returned debug text, so a report shows every field set before a failure.
        Dim debugData As New List(Of String)
        ' Accrual debit lines are gathered here on their own and appended after the accrual head
        ' and credit lines, so each accrual appears as one block in the debug output.
        Dim accrualDebugData As New List(Of String)
        ' One entry per accrual row, holding the full row amount and the month count. The list is
        ' passed to LocalCurrencyAccrual later, which decides whether the accrual is created.
        Dim invoiceAccrualAmounts As New List(Of SupplierInvoiceAccrualAmount)
        ' Becomes True as soon as any row qualifies as an accrual row. It gates the balancing
        ' credit row and the final accrual creation.
        Dim isAccrual As Boolean

        ' All connectors are created after SetConnectionCredentials, so they use the credentials
        ' taken from MelroroCommon.externalSyncConfig.
        Dim invoiceConnector As New SupplierInvoiceConnector With {.RequestXml = True, .ResponseXml = True}
        Dim archiveConnector As New ArchiveConnector With {.RequestXml = True, .ResponseXml = True}
        Dim accrualConnector As New SupplierInvoiceAccrualConnector With {.RequestXml = True, .ResponseXml = True}
        Dim projectConnector As New ProjectConnector With {.RequestXml = True, .ResponseXml = True}
        Dim invoice = New SupplierInvoice()
        ' The accrual object is filled across loop iterations. Its head is set from the first
        ' accrual row, and each later accrual row only adds to its total and rows.
        Dim accrual = New SupplierInvoiceAccrual()

        ' Parameter9 and Parameter10 are compared with the string "1". Any other value, empty
        ' included, counts as off.
        Dim allowLocalCurrencyAccrual = MelroroCommon.externalSyncConfig.Parameter9
        Dim bookeep As Boolean = (MelroroCommon.externalSyncConfig.Parameter10 = "1")

        ' The locked-period check runs only when Parameter9 and Parameter10 are both "1" and the
        ' status is 3. It throws before anything is sent to Fortnox, so a rejected invoice creates
        ' nothing remotely.
        If allowLocalCurrencyAccrual = "1" And bookeep = True And nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(3) Then
            Dim lockedPeriodConnector As New LockedPeriodConnector With {.RequestXml = True, .ResponseXml = True}
            ' This fetches the account's current locked period. Its EndDate is a string and is
            ' parsed below.
            Dim lockedPeriod = lockedPeriodConnector.Get()

            Dim stringLockedPeriodDate As Date
            If Not Date.TryParse(lockedPeriod.EndDate, stringLockedPeriodDate) Then
                stringLockedPeriodDate = Nothing
            End If
            Dim stringInvoiceDate As Date
            If Not Date.TryParse(nodeContent(rs2("str_data"), "str_invoice_date", vbNullChar), stringInvoiceDate) Then
                stringInvoiceDate = Nothing
            End If

            ' The comparison is inclusive, so an invoice dated on the locked end date itself is
            ' rejected. An unparsable invoice date becomes Date.MinValue and always throws. An
            ' unparsable end date becomes Date.MinValue and never throws.
            If stringInvoiceDate <= stringLockedPeriodDate Then
                Throw New Exception($"Perioden är låst t.o.m. {lockedPeriod.EndDate}")
            End If
        End If

        ' VB evaluates And before Or, so this reads as (Parameter9 = "1" And status 3) Or
        ' Parameter9 <> "1" Or status 4. Nothing is exported when Parameter9 is "1" and the status
        ' is neither 3 nor 4.
        If allowLocalCurrencyAccrual = "1" And nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(3) _
            Or allowLocalCurrencyAccrual <> "1" Or nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(4) Then
            ' A DBNull str_updateid becomes empty, which leaves GivenNumber unset and makes the
            ' invoice look new. The number is later taken from the create result.
            Dim updateid As String = If(IsDBNull(rs2("str_updateid")), "", rs2("str_updateid"))

            ' When set, the given number identifies the remote invoice for Update and Cancel and
            ' is the write-back value on status 4.
            If updateid <> "" Then
                invoice.GivenNumber = toSQLint(updateid)
                debugData.Add("GivenNumber: " & toSQLint(updateid))
            End If

            ' The header is built for status 3, or for any status except 4 when Parameter9 is not
            ' "1". A status 4 record carries only the GivenNumber needed by Cancel.
            If (nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(3) Or allowLocalCurrencyAccrual <> "1") And Not (nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(4)) Then

                Try
                    ' Invoice type "K" marks a credit invoice. It flips the sign of both totals
                    ' and sets the Credit flag.
                    Dim isCredit As Boolean = (nodeContent(rs2("str_data"), "str_type_of_invoice", "") = "K")

                    ' An empty or non-numeric dec_total makes the conversion throw. The Catch
                    ' below then reports and rethrows it together with the debug lines gathered so
                    ' far.
                    Dim level_total = CDbl(CDec(nodeContent(rs2("str_data"), "dec_total", "")))
                    ' A missing VAT amount counts as 0.0, so the sign flip below never sees an
                    ' empty value.
                    Dim level_total_vat = If(nodeContent(rs2("str_data"), "dec_vat_amount", "") = "", 0.0, CDbl(CDec(nodeContent(rs2("str_data"), "dec_vat_amount", ""))))

                    ' Both totals are negated for credits. Example: dec_total 500 and VAT 100
                    ' become -500 and -100.
                    If isCredit Then
                        level_total *= -1
                        level_total_vat *= -1
                    End If

                    invoice.InvoiceNumber = nodeContent(rs2("str_data"), "str_invoice_number", "")
                    debugData.Add("InvoiceNumber: " & nodeContent(rs2("str_data"), "str_invoice_number", ""))

                    ' The Double is turned into text by the current culture, which may use a comma
                    ' decimal separator. Replacing commas with dots keeps the value in dot form,
                    ' so -500.5 is sent as "-500.5".
                    invoice.Total = Replace(CType(level_total, String), ",", ".")
                    debugData.Add("Total: " & Replace(CType(level_total, String), ",", "."))

                    ' When the VAT node is empty, the literal "0" is sent instead of the converted
                    ' value.
                    If nodeContent(rs2("str_data"), "dec_vat_amount", "") = "" Then
                        invoice.VAT = CType(0, String)
                        debugData.Add("VAT: 0")
                    Else
                        invoice.VAT = Replace(CType(level_total_vat, String), ",", ".")
                        debugData.Add("VAT: " & Replace(CType(level_total_vat, String), ",", "."))
                    End If

                    invoice.InvoiceDate = nodeContent(rs2("str_data"), "str_invoice_date", "")
                    debugData.Add("InvoiceDate: " & nodeContent(rs2("str_data"), "str_invoice_date", ""))
                    invoice.DueDate = nodeContent(rs2("str_data"), "str_due_date", "")
                    debugData.Add("DueDate: " & nodeContent(rs2("str_data"), "str_due_date", ""))
                    invoice.Currency = nodeContent(rs2("str_data"), "str_currency_code", "")
                    debugData.Add("Currency: " & nodeContent(rs2("str_data"), "str_currency_code", ""))
                    invoice.Credit = isCredit
                    debugData.Add("Credit: " & isCredit)
                    invoice.SupplierNumber = nodeContent(rs2("str_data"), "str_supplier_number", "")
                    debugData.Add("SupplierNumber: " & nodeContent(rs2("str_data"), "str_supplier_number", ""))
                    invoice.SupplierName = nodeContent(rs2("str_data"), "str_supplier_name", "")
                    debugData.Add("SupplierName: " & nodeContent(rs2("str_data"), "str_supplier_name", ""))
                    invoice.OCR = nodeContent(rs2("str_data"), "str_organisation_number", "")
                    debugData.Add("OCR: " & nodeContent(rs2("str_data"), "str_organisation_number", ""))

                    ' Comments are built from the parsed sync XML only when Parameter15 is not
                    ' "1". Otherwise the invoice carries no comments.
                    If externalSyncConfig.Parameter15 <> "1" Then
                        Dim comments = xmlRoot.FormatComments
                        invoice.Comments = comments
                        debugData.Add($"Comments: {comments}")

                    End If

                Catch ex As Exception
                    ' The message joins all header debug lines gathered before the failure.
                    ' HandleSynkException records it, and it is then rethrown with the original
                    ' exception as inner exception.
                    Dim str_exception As String = "Error on adding header data - externalSyncObjecttypeSupplierinvoice: " & Join(debugData.ToArray(), vbNewLine)
                    '** Report to db
                    HandleSynkException(externalSyncConfig, str_exception)
                    Throw New Exception(str_exception, ex)
                End Try

                ''*** Iterate rows 

                If nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(3) Then

                    Dim accountAccrualTimeStart = MelroroCommon.externalSyncConfig.Parameter4 ' PARAMETER-set in settings - Field curresponds to field in Melroro-xml file - str_supplier_accrual
                    Dim accountAccrualCounter = MelroroCommon.externalSyncConfig.Parameter5 ' PARAMETER-set in settings - Field curresponds to field in Melroro-xml file - str_accrual_counter_account

                    ' Check for more rows in XML
                    ' The fields we need ones - str_supplier_accrual - str_accrual_counter_account

                    Dim rowData As New List(Of Dictionary(Of String, String))

                    ' Rows and accruals are handled only for status 3. When Parameter9 is not "1"
                    ' and the status is something else, the invoice is sent with header data only.
                    ' The row count comes from counting "<row>" occurrences in str_data, and i
                    ' runs from 0 to count - 1 as the row index in each node path.
                    Dim int_count = occurrences(rs2("str_data"), "<row>")
                    For i As Object = 0 To int_count - 1

                        Dim accrutalTimeStart = nodeContent(rs2("str_data"), "row[" & i & "]/time_accrual_start_date", "")
                        Dim accrutalTimes = nodeContent(rs2("str_data"), "row[" & i & "]/int_accrual_months", "")
                        Dim accrutalAccount = nodeContent(rs2("str_data"), "row[" & i & "]/str_accrual_counter_account", "")

                        ' A row counts as an accrual row only when its accrual start date, month
                        ' count and counter account are all non-empty. If any one is missing, the
                        ' row is treated as a normal invoice row.
                        Dim isAccrualRow = (accrutalTimeStart <> "") And (accrutalTimes <> "") And (accrutalAccount <> "")
                        If isAccrualRow Then
                            isAccrual = True
                        End If

                        ' A row object is built even for accrual rows, because its Account,
                        ' Project and CostCenter are copied onto the accrual debit row further
                        ' down.
                        Dim rowContent = New SupplierInvoiceRow
                        Try

                            debugData.Add("ROW START")

                            If isAccrualRow Then
                                debugData.Add("Row has accrual and will not be included on the supplierinvoice")
                            End If

                            Dim rowinfo = New List(Of String)()
                            Dim comments = nodeContent(rs2("str_data"), "row[" & i & "]/str_project", "")
                            Dim _rowData As New Dictionary(Of String, String)

                            ''*** Account
                            If nodeContent(rs2("str_data"), "row[" & i & "]/str_account_number", "") <> "" Then
                                rowContent.Account = nodeContent(rs2("str_data"), "row[" & i & "]/str_account_number", "")
                                rowinfo.Add("Account: " & nodeContent(rs2("str_data"), "row[" & i & "]/str_account_number", ""))
                            End If

                            ''*** AccountDescription
                            If nodeContent(rs2("str_data"), "row[" & i & "]/str_account_text", "") <> "" Then
                                rowContent.AccountDescription = nodeContent(rs2("str_data"), "row[" & i & "]/str_account_text", "")
                                rowinfo.Add("AccountDescription: " & nodeContent(rs2("str_data"), "row[" & i & "]/str_account_text", ""))
                            End If

                            ''*** CostCenter
                            If nodeContent(rs2("str_data"), "row[" & i & "]/str_profit_centre", "") <> "" Then
                                rowContent.CostCenter = nodeContent(rs2("str_data"), "row[" & i & "]/str_profit_centre", "")
                                rowinfo.Add("CostCenter: " & nodeContent(rs2("str_data"), "row[" & i & "]/str_profit_centre", ""))
                            End If

                            ''*** Project
                            If nodeContent(rs2("str_data"), "row[" & i & "]/str_project", "") <> "" Then
                                rowContent.Project = nodeContent(rs2("str_data"), "row[" & i & "]/str_project", "")
                                rowinfo.Add("Project: " & nodeContent(rs2("str_data"), "row[" & i & "]/str_project", ""))
                            End If


                            ' The amount goes through Decimal and then back to text, with any
                            ' comma replaced by a dot, as for the header totals.
                            If nodeContent(rs2("str_data"), "row[" & i & "]/dec_amount", "") <> "" Then
                                Dim string_total = CType(nodeContent(rs2("str_data"), "row[" & i & "]/dec_amount", ""), Decimal)
                                rowContent.Total = Replace(string_total, ",", ".")
                                rowinfo.Add("Total: " & Replace(string_total, ",", "."))
                            End If

                            ' Only rows that are not accrual rows and have int_insertspcs = "1"
                            ' are added to the invoice. Any other row is left out, although it is
                            ' still logged between ROW START and ROW END.
                            If isAccrualRow = False And (nodeContent(rs2("str_data"), "row[" & i & "]/int_insertspcs", "") = "1") Then
                                ''*** Adding rowcontent to main object        
                                invoice.SupplierInvoiceRows.Add(rowContent)
                                ' The row's field lines are added to the debug data only when the
                                ' row is actually sent.
                                debugData.Add(String.Join(vbNewLine, rowinfo.ToArray()))
                            End If

                            debugData.Add("ROW END")

                        Catch ex As Exception
                            ' Row failures are reported and rethrown the same way as header
                            ' failures, and the message includes every row logged so far.
                            Dim str_exception As String = "Error on adding rows - externalSyncObjecttypeSupplierinvoice: " & Join(debugData.ToArray(), vbNewLine)
                            '** Report to db
                            HandleSynkException(externalSyncConfig, str_exception)
                            Throw New Exception(str_exception, ex)
                        End Try

                        If isAccrualRow Then
                            'Check if accrual header is created if not create it
                            If accrual.SupplierInvoiceAccrualRows.Count < 1 Then
                                Serilog.Log.Information("Create accrual head")
                                ' The first accrual row's full amount starts the head total, and
                                ' each later accrual row adds its own amount.
                                Dim accrualDebetRowAmount As String = CType(nodeContent(rs2("str_data"), "row[" & i & "]/dec_amount", ""), Decimal)
                                accrual.AccrualAccount = accrutalAccount
                                accrual.CostAccount = nodeContent(rs2("str_data"), "row[" & i & "]/str_account_number", "")
                                ' GivenNumber may still be empty here for a new invoice. The
                                ' description is built again once the number is known, just before
                                ' the accrual is created.
                                accrual.Description = $"Periodisering av leverantörsfaktura {invoice.GivenNumber}"
                                accrual.StartDate = accrutalTimeStart
                                accrual.Times = accrutalTimes
                                ' The end date is the start date plus the month count, minus one
                                ' day. Example: a start on the first of a month with 3 months
                                ' gives the last day of the third month.
                                accrual.EndDate = Date.Parse(accrutalTimeStart).AddMonths(CInt(accrutalTimes)).AddDays(-1)
                                accrual.Period = SupplierInvoiceAccrualConnector.Period.None
                                accrual.Total = Replace(accrualDebetRowAmount, ",", ".")
                            Else
                                Serilog.Log.Information("Update accrual head")
                                Dim _accrualDebetRowTotal As String = CType(nodeContent(rs2("str_data"), "row[" & i & "]/dec_amount", ""), Decimal)
                                ' The stored total is in dot form, so it is switched back to a
                                ' comma before parsing and then added to this row's amount.
                                ' Example: a stored "100.5" plus a row amount of 50 gives 150.5,
                                ' which is stored again as "150.5".
                                Dim accrualDebetRowTotal As String = Double.Parse(Decimal.Parse(Replace(accrual.Total, ".", ",")) + Decimal.Parse(_accrualDebetRowTotal))
                                accrual.Total = Replace(accrualDebetRowTotal, ",", ".")
                            End If

                            Dim amount As String = CType(nodeContent(rs2("str_data"), "row[" & i & "]/dec_amount", ""), Decimal)
                            ' Each debit row carries one period's share. Example: an amount of
                            ' 1200 over 12 months gives 100. A month count of zero makes the
                            ' division throw outside any Try.
                            Dim amountPerPeriod As Double = Double.Parse(CType(Decimal.Parse(amount) / Int32.Parse(accrutalTimes), String))

                            Try
                                Serilog.Log.Information("Create Accrual Debit Rows")
                                ' The debit row copies Account, Project and CostCenter from the
                                ' invoice row built above, so it carries the row's own dimensions.
                                ' Its Debit is the per-period share, not the full amount.
                                Dim accrualRowDebit As New SupplierInvoiceAccrualRow With {
                                        .Project = rowContent.Project,
                                        .CostCenter = rowContent.CostCenter,
                                        .Account = rowContent.Account,
                                        .Credit = 0,
                                        .Debit = Replace(amountPerPeriod, ",", ".")
                                    }

                                accrualDebugData.AddRange(New List(Of String) From {"ACCRUAL DEBIT START",
                                                                                     $"RowDebitAccount: {accrualRowDebit.Account}",
                                                                                     $"RowDebitCredit: {accrualRowDebit.Credit}",
                                                                                     $"RowDebitDebit: {accrualRowDebit.Debit}",
                                                                                     $"RowDebitProject: {accrualRowDebit.Project}",
                                                                                     $"RowDebitCostCenter: {accrualRowDebit.CostCenter}",
                                                                                     "ACCRUAL DEBIT END"})

                                accrual.SupplierInvoiceAccrualRows.Add(accrualRowDebit)

                                ' The full amount and month count are recorded as well, so
                                ' LocalCurrencyAccrual gets the unsplit values for each accrual
                                ' row.
                                invoiceAccrualAmounts.Add(New SupplierInvoiceAccrualAmount(Decimal.Parse(amount), Int32.Parse(accrutalTimes)))

                                If accrualConnector.HasError Then
                                    Throw New Exception($"Error on createing accrual on supplierinvoice {invoice.GivenNumber} - {accrualConnector.Error.Code}, {accrualConnector.Error.Message}, {accrualConnector.Error.Error}")
                                End If

                            Catch ex As Exception

                                ' This message names only the invoice number and does not include
                                ' the debug lines.
                                Dim str_exception As String = $"Error on createing accrual on supplierinvoice {invoice.GivenNumber}"
                                '** Report to db
                                HandleSynkException(externalSyncConfig, str_exception)
                                Throw New Exception(str_exception, ex)
                            End Try
                            Serilog.Log.Information("Done with accrualrow")
                        End If

                    Next

                    ' After the loop, a single balancing credit row is added on the accrual
                    ' account. It is added only when at least one accrual row was seen.
                    If isAccrual Then
                        debugData.AddRange(New List(Of String) From {"ACCRUAL Head",
                                        $"AccrualAccount: {accrual.AccrualAccount}",
                                        $"CostAccount: {accrual.CostAccount}",
                                        $"Description: {accrual.Description}",
                                        $"StartDate: {accrual.StartDate}",
                                        $"EndDate: {accrual.EndDate}",
                                        $"SupplierInvoiceNumber: {accrual.SupplierInvoiceNumber}",
                                        $"Period: {accrual.Period}",
                                        $"Total: {accrual.Total}"
                                       })

                        Dim creditTotal As Decimal
                        ' The credit total is summed before the credit row is added, so it covers
                        ' only the debit rows. Example: debits of 100 and 50 give a credit of 150.
                        For Each accrualRow In accrual.SupplierInvoiceAccrualRows
                            Dim debet = Replace(accrualRow.Debit, ".", ",")
                            creditTotal += Decimal.Parse(debet)
                        Next
                        ' The Decimal sum goes through Double and then a comma-to-dot replacement,
                        ' matching the text form used by the debit rows.
                        Dim accrualCreditRowTotal As Double = Double.Parse(CType(creditTotal, String))
                        Dim accrualRowCredit As New SupplierInvoiceAccrualRow With {
                                .Account = accrual.AccrualAccount,
                                .Credit = Replace(accrualCreditRowTotal, ",", "."),
                                .Debit = 0
                        }
                        accrual.SupplierInvoiceAccrualRows.Add(accrualRowCredit)

                        debugData.AddRange(New List(Of String) From {"ACCRUAL CREDIT START",
                                                           $"RowCreditAccount: {accrualRowCredit.Account}",
                                                           $"RowCretidCredit: {accrualRowCredit.Credit}",
                                                           $"RowCreditDebit: {accrualRowCredit.Debit}",
                                                           "ACCRUAL CREDIT END"
                                                           })
                        debugData.Add(Join(accrualDebugData.ToArray(), vbNewLine))
                    End If

                End If
            End If

            ' The header, row and accrual debug lines are appended to the text this function
            ' returns, before the remote call is made.
            str_debugdata += String.Join(vbNewLine, debugData.ToArray())

            Dim resultInvoice As SupplierInvoice = Nothing

            ' Delete
            If nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(4) Then
                invoiceConnector.Cancel(invoice.GivenNumber)
            ElseIf Not allowLocalCurrencyAccrual = "1" Then
                ' Insert / Update
                If rs2("int_task") = 1 Then

                    ' int_task = 1 updates the remote invoice identified by GivenNumber. Any other
                    ' int_task value creates a new one.
                    resultInvoice = invoiceConnector.Update(invoice)

                Else
                    resultInvoice = invoiceConnector.Create(invoice)
                    ' A create result without a GivenNumber counts as failure. The connector's
                    ' error is thrown when one is present, and a fixed message otherwise.
                    If resultInvoice.GivenNumber Is Nothing Then
                        If invoiceConnector.HasError Then
                            Throw New Exception($"FORTNOX ERROR: Error on Insert / Update supplierinvoice: ({invoiceConnector.Error.Code}) - {invoiceConnector.Error.Message}")
                        Else
                            Throw New Exception("FORTNOX ERROR: Kunde ej skapa leverantörsfaktura i Fortnox")
                        End If

                    Else
                        Dim strUpdateSupplierinvoice As String = ""

                        '** On insert, save documentno as shadowreference on supplierinvoice
                        strUpdateSupplierinvoice = "update supplierinvoice set int_documentno = @documentno where id = @id"
                        Try
                            ' On create, the new Fortnox number is stored locally in
                            ' int_documentno of the row named by int_writebackid. query and conn3
                            ' are module-level, and a failure here is only logged, so the export
                            ' goes on.
                            query = New SqlCommand(strUpdateSupplierinvoice, conn3)
                            query.Parameters.AddWithValue("@documentno", resultInvoice.GivenNumber)
                            query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                            query.ExecuteNonQuery()
                        Catch exUS As Exception
                            Serilog.Log.Error(exUS, "FORTNOX ERROR: Failed update document_no {givennumber} on supplierinvoice", resultInvoice.GivenNumber)
                        End Try
                    End If
                End If
            ElseIf nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(3) Then

                ' Insert / Update
                If rs2("int_task") = 1 Then
                    ' This branch repeats the create/update and write-back steps above for status
                    ' 3 when Parameter9 is "1".
                    resultInvoice = invoiceConnector.Update(invoice)
                Else
                    resultInvoice = invoiceConnector.Create(invoice)
                    If resultInvoice.GivenNumber Is Nothing Then
                        If invoiceConnector.HasError Then
                            Throw New Exception($"FORTNOX ERROR: Error on Insert / Update supplierinvoice: ({invoiceConnector.Error.Code}) - {invoiceConnector.Error.Message}")
                        Else
                            Throw New Exception("FORTNOX ERROR: Kunde ej skapa leverantörsfaktura i Fortnox")
                        End If

                    Else
                        Dim strUpdateSupplierinvoice As String = ""

                        '** On insert, save documentno as shadowreference on supplierinvoice
                        strUpdateSupplierinvoice = "update supplierinvoice set int_documentno = @documentno where id = @id"
                        Try
                            query = New SqlCommand(strUpdateSupplierinvoice, conn3)
                            query.Parameters.AddWithValue("@documentno", resultInvoice.GivenNumber)
                            query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                            query.ExecuteNonQuery()
                        Catch exUS As Exception
                            Serilog.Log.Error(exUS, "FORTNOX ERROR: Failed update document_no {givennumber} on supplierinvoice", resultInvoice.GivenNumber)
                        End Try
                    End If
                End If

            End If

            ' A connector error is only logged here. Whether it also throws is decided by the
            ' final check further down.
            If invoiceConnector.HasError Then
                Serilog.Log.Error($"FORTNOX ERROR: Error on Insert / Update supplierinvoice: ({invoiceConnector.Error.Code}) - {invoiceConnector.Error.Message}")
            Else
                ' The local sum is stored only when the call returned an invoice and the record
                ' has a writeback id. The text StoreSupplierinvoiceLocalSum returns is appended to
                ' the debug output.
                If resultInvoice IsNot Nothing AndAlso Not invoiceConnector.HasError AndAlso Not IsDBNull(rs2("int_writebackid")) Then
                    str_debugdata += StoreSupplierinvoiceLocalSum(resultInvoice, CType(rs2("int_writebackid"), Integer))
                End If
            End If

            ' For a new invoice, the number assigned by Fortnox is copied onto the local object,
            ' so the accrual and the write-back can refer to it.
            If invoice.GivenNumber = "" Then
                invoice.GivenNumber = resultInvoice.GivenNumber
            End If

            ' The accrual is sent only after the invoice exists and only when LocalCurrencyAccrual
            ' agrees, given the invoice, its result, the accrual and the recorded amounts.
            ' Short-circuiting skips that call when no row was an accrual row.
            If isAccrual AndAlso LocalCurrencyAccrual(externalSyncConfig, invoice, resultInvoice, accrual, invoiceAccrualAmounts, str_debugdata) Then
                accrual.SupplierInvoiceNumber = invoice.GivenNumber
                accrual.Description = $"Periodisering av leverantörsfaktura {invoice.GivenNumber}"
                ' An error creating the accrual is logged but not thrown, so the steps after it
                ' still run.
                Dim resultAccrual = accrualConnector.Create(accrual)
                If accrualConnector.HasError Then
                    Serilog.Log.Error($"FORTNOX ERROR: Error on Insert supplierinvoiceAccruals: ({accrualConnector.Error.Code}) - {accrualConnector.Error.Message}")
                End If
                Serilog.Log.Information($"Accrual created for supplierinvoice: {accrual.SupplierInvoiceNumber}")
            End If


            'Upload supplierinvoice file if and only if created
            Dim fileConnectionConnector = New SupplierInvoiceFileConnectionConnector With {.RequestXml = True, .ResponseXml = True}
            Dim fileObject As ExternalSync.Fortnox.APILibrary.Entities.File = Nothing

            ' The PDF is attached only on create (int_task = 0) and only when the result carries a
            ' Fortnox number, which is also used to name the file.
            If rs2("int_task") = 0 AndAlso resultInvoice IsNot Nothing AndAlso resultInvoice.GivenNumber IsNot Nothing Then
                Try
                    Dim docValue, docSQL As String
                    ' Checking information_schema for a supplierinvoice_blob table decides where
                    ' the PDF bytes are read from: that table, keyed by int_supplierinvoice, when
                    ' it exists, or otherwise the supplierinvoice table itself.
                    docSQL = "select * from information_schema.tables where table_name = 'supplierinvoice_blob'"

                    Dim tableQuery As New SqlCommand(docSQL, conn3)

                    Dim tableReader As SqlDataReader = tableQuery.ExecuteReader()
                    ' Read returns True only when the schema query found the table. The reader is
                    ' closed before the next command runs on conn3.
                    Dim hasdocblob As Boolean = tableReader.Read

                    tableReader.Close()

                    If hasdocblob = True Then

                        docValue = "select bin_invoice from supplierinvoice_blob where int_supplierinvoice = @id"

                    Else
                        docValue = "select bin_invoice from supplierinvoice where id = @id"

                    End If

                    Dim docQuery As New SqlCommand(docValue, conn3)
                    ' The writeback id is passed as trimmed text rather than as a number.
                    docQuery.Parameters.AddWithValue("@id", rs2("int_writebackid").ToString.Trim)

                    Dim docReader As SqlDataReader = docQuery.ExecuteReader

                    ' The temporary file is named after the new Fortnox number inside TEMP_FOLDER.
                    Dim _filename = TEMP_FOLDER & "/supplierinvoice_" & resultInvoice.GivenNumber & ".pdf"
                    Try
                        ' Each row found rewrites the same file, because File.Create truncates it,
                        ' so the bytes of the last row read are what get uploaded.
                        While docReader.Read
                            Dim buffer() As Byte = DirectCast(docReader("bin_invoice"), Byte())
                            Using output_stream As FileStream = System.IO.File.Create(_filename)
                                output_stream.Write(buffer, 0, buffer.Length)
                            End Using
                        End While
                    Finally
                        docReader.Close()
                    End Try

                    Try
                        ' The file is uploaded into the archive's supplier invoice root folder and
                        ' then linked to the invoice by its file id and invoice number. Both steps
                        ' must succeed for the attachment to show on the invoice.
                        Dim folder = archiveConnector.Find(ArchiveConnector.RootFolder.SupplierInvoices)

                        fileObject = archiveConnector.UploadFile(_filename, folder.Id)

                        If archiveConnector.HasError Then
                            Dim str_exception As String = "Error on upploading file/pdf data - externalSyncObjecttypeSupplierinvoice: " & archiveConnector.Error.Message.ToString()
                            '** Report to db
                            HandleSynkException(externalSyncConfig, str_exception)
                            Throw New Exception(str_exception)
                        Else
                            Dim supplierInvoiceFileConnection = New SupplierInvoiceFileConnection() With {
                                        .FileId = fileObject.Id,
                                        .SupplierInvoiceNumber = resultInvoice.GivenNumber
                                    }

                            Dim resultSupplierInvoiceFileConnection = fileConnectionConnector.Create(supplierInvoiceFileConnection)

                            If fileConnectionConnector.HasError Then
                                Dim str_exception As String = "Error on connecting pdf with invoice - externalSyncObjecttypeSupplierinvoice: " & fileConnectionConnector.Error.Message.ToString()
                                '** Report to db
                                HandleSynkException(externalSyncConfig, str_exception)
                                Throw New Exception(str_exception)
                            End If
                        End If
                    Finally
                        ' Deleting in Finally removes the temporary file whether the upload and
                        ' link succeeded or threw.
                        System.IO.File.Delete(_filename)
                    End Try
                Catch ex As Exception
                    ' Every failure in the attachment step is logged and swallowed, so a missing
                    ' or rejected PDF never stops bookkeeping or the write-back. The archive and
                    ' link errors have already been sent to HandleSynkException before they were
                    ' thrown.
                    Serilog.Log.Error(ex, $"Error on adding file/pdf data - {ex.Message} - {ex.InnerException?.Message} - externalSyncObjecttypeSupplierinvoice: {Join(debugData.ToArray(), vbNewLine)}")
                End Try
            End If

            ' Bookkeeping runs only when Parameter10 is "1" and the status is 3. It uses the
            ' number from the create or update result.
            If MelroroCommon.externalSyncConfig.Parameter10 = "1" And nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(3) Then
                invoiceConnector.Bookkeep(resultInvoice.GivenNumber)
                str_debugdata += String.Format("{0} Supplierinvoice : Bookkept {1}", vbNewLine, vbNewLine)
            End If

            ' Any connector error throws when the status is 3. For other statuses, errors with
            ' codes 2000755 or 2000416 are let through, and the record still gets its write-back
            ' value.
            If invoiceConnector.HasError AndAlso ((invoiceConnector.Error.Code <> "2000755" And invoiceConnector.Error.Code <> "2000416") Or nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(3)) Then
                Dim str_exception As String = String.Format("FORTNOX ERROR: ERROR with code {0} (type response) Fortnox 3 export externalSyncObjecttypeSupplierinvoice: {1}{2}{3}",
                                                invoiceConnector.Error.Code,
                                                invoiceConnector.Error.Message,
                                                vbNewLine,
                                                str_debugdata
                                                )

                '** Report to db
                HandleSynkException(externalSyncConfig, str_exception)
                Throw New Exception(str_exception)
            Else

                ' A cancel returns no result invoice, so status 4 writes back the given number
                ' read from str_updateid. Every other status writes back the number from the
                ' Fortnox result.
                If nodeContent(rs2("str_data"), "int_status", vbNullChar) = CStr(4) Then
                    writebackvalue = invoice.GivenNumber
                Else
                    writebackvalue = resultInvoice.GivenNumber
                End If

            End If

        End If

        ' The returned text holds the incoming debug data plus everything this export appended,
        ' including the bookkeeping note.
        Return str_debugdata

    End Function

End Module

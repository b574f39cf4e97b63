' Exports one queued supplier invoice record to Fortnox and writes the resulting invoice number
' back to the caller and the local database. Header and row values are read from the current
' record's str_data through RekylCommon.nodeContent. They fill a SupplierInvoice and, for rows
' carrying accrual data, a SupplierInvoiceAccrual, and the invoice is then cancelled, updated or
' created through the connectors. Parameter9, Parameter10 and the record's int_status choose the
' path: status 4 cancels, status 3 also gets rows, and Parameter10 adds a locked-period check and
' bookkeeping. After a create, the Fortnox number goes into the local supplierinvoice table, local
' sums and the accrual are synced, and the stored PDF is uploaded and linked to the invoice. All
' of this depends on the shared RekylCommon.rs2 record, RekylCommon.externalSyncConfig and the
' module's conn3 connection.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Imports Newtonsoft.Json
Imports Serilog

Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors.TimeReportConnector
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export

Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.Core.Types.__ERP

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Works on the record held in RekylCommon.rs2 rather than on an argument. str_debugdata is
    ''' taken by value, so the debug text built here reaches the caller only through the return
    ''' value. writebackvalue receives the Fortnox invoice number, or is left unchanged when the
    ''' record is skipped.
    ''' </summary>
    Private Function ExportSupplierinvoice(externalSyncConfig As ExternalSyncConfig, str_debugdata As String, ByRef writebackvalue As Integer) As String

        ' The parsed XML is used only for the invoice comments; every other value is read from
        ' str_data through nodeContent.
        Dim xml As XElement = ParseSyncData()
        ' Credentials come from RekylCommon.externalSyncConfig, not from the argument of the same
        ' name; the argument is used only for Parameter15 and for exception reporting.
        SetConnectionCredentials(RekylCommon.externalSyncConfig)

        If sync_debug = True Then Serilog.Log.Information("Entry type is SUPPLIERINVOICE")

        ' debugcollector gathers the values sent to Fortnox so that a failure message can list
        ' them. accrualdebugcollector keeps the accrual debit rows apart until they are appended
        ' after the credit row. accrualRowAmounts keeps each accrual row's full amount and month
        ' count for LocalCurrencyAccrual.
        Dim debugcollector As New List(Of String)
        Dim accrualdebugcollector As New List(Of String)
        Dim accrualRowAmounts As New List(Of SupplierInvoiceAccrualAmount)

        'Create connectors
        Dim invoiceConnector As New SupplierInvoiceConnector() With {
            .RequestXml = True,
            .ResponseXml = True
        }

        Dim archiveConnector As New ArchiveConnector() With {
            .RequestXml = True,
            .ResponseXml = True
        }

        Dim accrualConnector As New SupplierInvoiceAccrualConnector() With {
            .RequestXml = True,
            .ResponseXml = True
        }

        Dim projectConnector As New ProjectConnector() With {
            .RequestXml = True,
            .ResponseXml = True
        }

        'Create objects
        Dim invoice As New SupplierInvoice()
        ' Filled only from rows with complete accrual data, and sent to Fortnox only when at least
        ' one such row exists and LocalCurrencyAccrual returns True.
        Dim accrual As New SupplierInvoiceAccrual()

        ' With Parameter9 set to "1", only status 3 and status 4 records are exported. Parameter10
        ' set to "1" enables bookkeeping of status 3 invoices and, together with Parameter9, the
        ' locked-period check.
        Dim lstr_localcurrency As String = RekylCommon.externalSyncConfig.Parameter9
        Dim localCurrency As Boolean = (RekylCommon.externalSyncConfig.Parameter10 = "1")
        ' Turns True at the first row with complete accrual data and never resets, so one such row
        ' sends the whole invoice through the accrual steps.
        Dim useAccrual As Boolean

        ' A status 3 invoice is rejected before anything is sent if its date is on or before the
        ' end of Fortnox's locked period. Dates that fail to parse fall back to DateTime.MinValue.
        ' So an unparseable invoice date is always rejected, while an unparseable period end lets
        ' through any invoice with a parseable date.
        If ((lstr_localcurrency = "1") And (localCurrency) And (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(3))) Then
            Dim lockedPeriodConnector = New LockedPeriodConnector With {.RequestXml = True, .ResponseXml = True}
            Dim period As LockedPeriod = lockedPeriodConnector.Get()
            Dim lockedDate As DateTime
            If Not DateTime.TryParse(period.EndDate, lockedDate) Then
                lockedDate = DateTime.MinValue
            End If
            Dim invoiceDate As DateTime
            If Not DateTime.TryParse(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_invoice_date"), invoiceDate) Then
                invoiceDate = DateTime.MinValue
            End If
            If (invoiceDate <= lockedDate) Then
                Throw New Exception($"Perioden är låst t.o.m. {period.EndDate}")
            End If
        End If

        ' Records are processed when Parameter9 is not "1", or when the status is 3 or 4. With
        ' Parameter9 "1" and any other status the whole block is skipped and str_debugdata is
        ' returned as received.
        If ((lstr_localcurrency = "1") And (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(3))) Or (lstr_localcurrency <> "1") Or (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(4)) Then

            ' A DBNull str_updateid becomes an empty string, meaning no Fortnox number is known
            ' yet. Otherwise the number is forced onto the invoice, and the status 4 cancel call
            ' passes exactly this number.
            Dim updateIdValue As String = If(IsDBNull(RekylCommon.rs2("str_updateid")), "", RekylCommon.rs2("str_updateid"))

            'Set documentnumber in Fortnox if specific cases
            If Not updateIdValue = "" Then
                invoice.GivenNumber = RekylCommon.toSQLint(updateIdValue)
                debugcollector.Add("GivenNumber: " & RekylCommon.toSQLint(updateIdValue))
            End If

            ' Header data is built for status 3 and, when Parameter9 is not "1", for every status
            ' except 4; a cancel needs only the number set above.
            If ((RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(3)) Or (Not lstr_localcurrency = "1")) And (Not RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(4)) Then
                ' Any conversion failure in the header is reported through HandleSynkException
                ' with the values gathered so far, then rethrown, so the export stops before
                ' anything is sent. One example is an empty dec_total making CDec throw.
                Try

                    'Check if credit is set. Credit invoices has to have total and vat with minus or change type of invoice
                    Dim credit As Boolean = If(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_type_of_invoice", "") = "K", True, False)
                    ' For a credit invoice (type "K"), total and VAT are both negated, so a stored
                    ' total of 500 is sent as -500 with Credit set to True. An empty VAT amount
                    ' counts as 0.
                    Dim total As Double = CDec(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "dec_total", ""))
                    Dim vat As Double = If(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "dec_vat_amount", "") = "", 0, CDec(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "dec_vat_amount", "")))

                    If credit Then
                        total = total * -1
                        vat = vat * -1
                    End If

                    'Add header information to the invoice object
                    invoice.InvoiceNumber = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_invoice_number", "")
                    debugcollector.Add("InvoiceNumber: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_invoice_number", ""))
                    ' The Double is turned into text in the current culture and any decimal comma
                    ' is replaced by a point, so 1250,5 is sent as "1250.5". Each amount converted
                    ' from a number in this function goes through the same replacement.
                    invoice.Total = Replace(total, ",", ".")
                    debugcollector.Add("Total: " & Replace(total, ",", "."))
                    If RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "dec_vat_amount", "") = "" Then
                        invoice.VAT = 0
                        debugcollector.Add("VAT: 0")
                    Else
                        invoice.VAT = Replace(vat, ",", ".")
                        debugcollector.Add("VAT: " & Replace(vat, ",", "."))
                    End If

                    invoice.InvoiceDate = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_invoice_date", "")
                    debugcollector.Add("InvoiceDate: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_invoice_date", ""))
                    invoice.DueDate = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_due_date", "")
                    debugcollector.Add("DueDate: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_due_date", ""))
                    invoice.Currency = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_currency_code", "")
                    debugcollector.Add("Currency: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_currency_code", ""))
                    invoice.Credit = credit
                    debugcollector.Add("Credit: " & credit)

                    invoice.SupplierNumber = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_supplier_number", "")
                    debugcollector.Add("SupplierNumber: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_supplier_number", ""))
                    invoice.SupplierName = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_supplier_name", "")
                    debugcollector.Add("SupplierName: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_supplier_name", ""))
                    invoice.OCR = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_organisation_number", "")
                    debugcollector.Add("OCR: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "str_organisation_number", ""))
                    ' Comments are taken from the parsed sync data unless the argument's
                    ' Parameter15 is "1".
                    If Not externalSyncConfig.Parameter15 = "1" Then
                        Dim comments = xml.FormatComments()
                        invoice.Comments = comments
                        debugcollector.Add($"Comments: {comments}")
                    End If


                Catch ex As Exception
                    Dim exstring = "Error on adding header data - externalSyncObjecttypeSupplierinvoice: " & Join(debugcollector.ToArray, vbNewLine)
                    RekylCommon.HandleSynkException(externalSyncConfig, exstring)
                    Throw New Exception(exstring, ex)
                End Try

                ' Rows and accruals are built only for status 3, so with Parameter9 not "1" the
                ' other statuses send a header-only invoice.
                If RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(3) Then
                    'Loop rows
                    Dim accountnumber As String = RekylCommon.externalSyncConfig.Parameter4
                    Dim vat_account As String = RekylCommon.externalSyncConfig.Parameter5

                    Dim storeAccounts As New List(Of Dictionary(Of String, String))

                    ' The row count is the number of "<row>" occurrences in str_data. Each row is
                    ' then read by index through the "row[n]/field" path.
                    Dim no_of_rows As Object = RekylCommon.occurrences(RekylCommon.rs2("str_data"), "<row>")

                    For jVariable = 0 To no_of_rows - 1
                        Dim time_startDate = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/time_accrual_start_date", "")
                        Dim int_noOfMonths = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/int_accrual_months", "")
                        Dim str_accrual_account = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_accrual_counter_account", "")
                        ' A row counts as an accrual row only when start date, month count and
                        ' counter account are all present. Such a row is kept off the invoice and
                        ' represented by the accrual instead.
                        Dim accrualInRow = ((time_startDate <> "") And (int_noOfMonths <> "") And (str_accrual_account <> ""))
                        If (accrualInRow) Then useAccrual = True
                        Dim row As SupplierInvoiceRow
                        Try
                            row = New SupplierInvoiceRow()
                            debugcollector.Add("ROW START")
                            If accrualInRow Then
                                debugcollector.Add("Row has accrual and will not be included on the supplierinvoice")
                            End If

                            Dim accountarray As New List(Of String)

                            Dim accountdictionary As Dictionary(Of String, String)

                            RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_project", "")
                            accountdictionary = New Dictionary(Of String, String)

                            ' Each dimension is set only when present. An absent account, cost
                            ' centre or project leaves that row property at its default and is
                            ' left out of the debug text.
                            If (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_account_number", "") <> "") Then
                                row.Account = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_account_number", "")
                                accountarray.Add("Account: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_account_number", ""))
                            End If
                            If (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_account_text", "") <> "") Then
                                row.AccountDescription = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_account_text", "")
                                accountarray.Add("AccountDescription: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_account_text", ""))
                            End If
                            If (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_profit_centre", "") <> "") Then
                                row.CostCenter = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_profit_centre", "")
                                accountarray.Add("CostCenter: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_profit_centre", ""))
                            End If
                            If (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_project", "") <> "") Then
                                row.Project = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_project", "")
                                accountarray.Add("Project: " & RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_project", ""))
                            End If
                            If (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/dec_amount", "") <> "") Then
                                Dim rowTotal As String
                                ' The amount passes through CDec before being turned back into
                                ' point-formatted text, so an unparseable amount throws and ends
                                ' the export through the handler below.
                                rowTotal = CDec(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/dec_amount", ""))
                                row.Total = Replace(rowTotal, ",", ".")
                                accountarray.Add("Total: " & Replace(rowTotal, ",", "."))
                            End If

                            ' A row reaches the invoice only when it is not an accrual row and its
                            ' int_insertspcs is "1". Other rows are built and logged as ROW
                            ' START/ROW END but discarded.
                            If ((accrualInRow = False) And (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/int_insertspcs", "") = "1")) Then
                                invoice.SupplierInvoiceRows.Add(row)
                                debugcollector.Add(Join(accountarray.ToArray, vbNewLine))
                            End If
                            debugcollector.Add("ROW END")
                        Catch ex As Exception
                            Dim exstring = "Error on adding rows - externalSyncObjecttypeSupplierinvoice: " & Join(debugcollector.ToArray, vbNewLine)
                            RekylCommon.HandleSynkException(externalSyncConfig, exstring)
                            Throw New Exception(exstring, ex)
                        End Try
                        If accrualInRow Then
                            ' The first accrual row fills the head, and its cost account, start
                            ' date and month count apply to the whole accrual; later accrual rows
                            ' only add their amount to Total. The end date is the start plus the
                            ' month count minus one day, so a start on the first of a month with 3
                            ' months ends on the last day of the third month.
                            If (accrual.SupplierInvoiceAccrualRows.Count < 1) Then
                                Log.Information("Create accrual head")
                                Dim invoiceCurrency As String = CDec(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/dec_amount", ""))
                                accrual.AccrualAccount = str_accrual_account
                                accrual.CostAccount = RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/str_account_number", "")
                                ' For a new invoice GivenNumber is still empty here; the
                                ' description is rebuilt once Fortnox has assigned the number.
                                accrual.Description = $"Periodisering av leverantörsfaktura {invoice.GivenNumber}"
                                accrual.StartDate = time_startDate
                                accrual.Times = int_noOfMonths
                                accrual.EndDate = DateTime.Parse(time_startDate).AddMonths(int_noOfMonths).AddDays(-1)
                                accrual.Period = SupplierInvoiceAccrualConnector.Period.Monthly
                                accrual.Total = Replace(invoiceCurrency, ",", ".")
                            Else
                                Log.Information("Update accrual head")
                                Dim accrualAmount As String = CDec(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/dec_amount", ""))
                                ' Total is stored with a decimal point, so it is put back into
                                ' comma form before Decimal.Parse, added to the row amount and
                                ' stored with a point again. A Total of 1200 plus a row of 600
                                ' gives "1800".
                                Dim sum As String = Double.Parse(Decimal.Add(Decimal.Parse(Replace(accrual.Total, ".", ",")), Decimal.Parse(accrualAmount)))
                                accrual.Total = Replace(sum, ",", ".")
                            End If

                            Dim invoiceValue As String = CDec(RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "row[" & jVariable & "]/dec_amount", ""))
                            ' Each accrual row adds one debit row carrying a single month's share
                            ' of its amount, with the row's own account, project and cost centre.
                            ' For example, 1200 over 3 months debits 400. The full amount and
                            ' month count are recorded separately in accrualRowAmounts.
                            Dim accrualRowValue As Double = Double.Parse(CStr(Decimal.Parse(invoiceValue) / Integer.Parse(int_noOfMonths)))

                            Try
                                Log.Information("Create Accrual Debit Rows")
                                Dim accrualRow As New SupplierInvoiceAccrualRow()
                                accrualRow.Project = row.Project
                                accrualRow.CostCenter = row.CostCenter
                                accrualRow.Account = row.Account
                                accrualRow.Credit = 0
                                accrualRow.Debit = Replace(accrualRowValue, ",", ".")

                                accrualdebugcollector.AddRange(New List(Of String) From {
                                        "ACCRUAL DEBIT START",
                                        $"RowDebitAccount: {accrualRow.Account}",
                                        $"RowDebitCredit: {accrualRow.Credit}",
                                        $"RowDebitDebit: {accrualRow.Debit}",
                                        $"RowDebitProject: {accrualRow.Project}",
                                        $"RowDebitCostCenter: {accrualRow.CostCenter}",
                                        "ACCRUAL DEBIT END"
                                    })

                                accrual.SupplierInvoiceAccrualRows.Add(accrualRow)
                                accrualRowAmounts.Add(New SupplierInvoiceAccrualAmount(Decimal.Parse(invoiceValue), Integer.Parse(int_noOfMonths)))
                                If (accrualConnector.HasError) Then
                                    Throw New Exception($"Error on createing accrual on supplierinvoice {invoice.GivenNumber} - {accrualConnector.Error.Code}, {accrualConnector.Error.Message}, {accrualConnector.Error.Error}")
                                End If
                            Catch ex As Exception
                                ' A failure while building an accrual row is reported and
                                ' rethrown, ending the export before the invoice is sent.
                                Dim exstring = $"Error on createing accrual on supplierinvoice {invoice.GivenNumber}"
                                RekylCommon.HandleSynkException(externalSyncConfig, exstring)
                                Throw New Exception(exstring, ex)
                            End Try

                            Log.Information("Done with accrualrow")

                        End If
                    Next

                    If useAccrual Then
                        debugcollector.AddRange(New List(Of String) From {
                            "ACCRUAL Head",
                            $"AccrualAccount: {accrual.AccrualAccount}",
                            $"CostAccount: {accrual.CostAccount}",
                            $"Description: {accrual.Description}",
                            $"StartDate: {accrual.StartDate}",
                            $"EndDate: {accrual.EndDate}",
                            $"SupplierInvoiceNumber: {accrual.SupplierInvoiceNumber}",
                            $"Period: {accrual.Period}",
                            $"Total: {accrual.Total}"
                        })
                        ' One credit row on the accrual account balances all debit rows: debits of
                        ' 400 and 200 give a credit of 600. Each debit is parsed back from its
                        ' point-formatted text the same way as Total.
                        Dim accrualRowSum As Decimal
                        For Each row In accrual.SupplierInvoiceAccrualRows
                            Dim debit As String = Replace(row.Debit, ".", ",")
                            accrualRowSum += Decimal.Parse(debit)
                        Next

                        Dim totalDebitSum As Double = Double.Parse(CStr(accrualRowSum))
                        Dim accrualCreditRow As New SupplierInvoiceAccrualRow()
                        accrualCreditRow.Account = accrual.AccrualAccount
                        accrualCreditRow.Credit = Replace(totalDebitSum, ",", ".")
                        accrualCreditRow.Debit = 0
                        accrual.SupplierInvoiceAccrualRows.Add(accrualCreditRow)
                        debugcollector.AddRange(New List(Of String) From {"ACCRUAL CREDIT START", $"RowCreditAccount: {accrualCreditRow.Account}", $"RowCretidCredit: {accrualCreditRow.Credit}", $"RowCreditDebit: {accrualCreditRow.Debit}", "ACCRUAL CREDIT END"})

                        debugcollector.Add(Join(accrualdebugcollector.ToArray(), vbNewLine))
                    End If
                End If

            End If


            ' Everything collected so far is appended before sending, so the Fortnox error message
            ' built further down carries it.
            str_debugdata &= Join(debugcollector.ToArray, vbNewLine)

            Dim supplierinvoice As SupplierInvoice = Nothing

            Dim writebackId As String = If(IsDBNull(RekylCommon.rs2("str_updateid")), "", RekylCommon.rs2("str_updateid"))

            ' Status 4 cancels the invoice numbered from str_updateid and leaves supplierinvoice
            ' as Nothing. The local-sum sync and the file upload are therefore skipped for it.
            If (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(4)) Then
                invoiceConnector.Cancel(invoice.GivenNumber)
            Else
                ' Both branches below do the same work: the first serves every status except 4
                ' when Parameter9 is not "1", the second serves status 3 when Parameter9 is "1".
                ' int_task 1 updates an existing invoice; any other value creates a new one.
                If (Not lstr_localcurrency = "1") Then
                    Dim updateExistingInvoice As Boolean = RekylCommon.rs2("int_task") = 1
                    If updateExistingInvoice = True Then
                        supplierinvoice = invoiceConnector.Update(invoice)
                    Else
                        supplierinvoice = invoiceConnector.Create(invoice)

                        ' A created invoice without a number is treated as failed, and the
                        ' connector's error is thrown when it has one. The number is then written
                        ' to int_documentno of the local row identified by int_writebackid. A
                        ' failure there is only logged, so the export carries on.
                        If (supplierinvoice.GivenNumber Is Nothing) Then
                            If invoiceConnector.HasError Then
                                Throw New Exception($"FORTNOX ERROR: Error on Insert / Update supplierinvoice: ({invoiceConnector.Error.Code}) - {invoiceConnector.Error.Message}")
                            Else
                                Throw New Exception($"FORTNOX ERROR: Kunde ej skapa leverantörsfaktura i Fortnox")
                            End If
                        End If
                        Dim sqlcommand_text As String = ""
                        sqlcommand_text = "update supplierinvoice set int_documentno = @documentno where id = @writebackid"
                        Try
                            query = New SqlCommand(sqlcommand_text, conn3)
                            query.Parameters.AddWithValue("@documentno", supplierinvoice.GivenNumber)
                            query.Parameters.AddWithValue("@writebackid", RekylCommon.rs2("int_writebackid"))
                            query.ExecuteNonQuery()
                        Catch e As Exception
                            Log.Error(e, "FORTNOX ERROR: Failed update document_no {givennumber} on supplierinvoice", supplierinvoice.GivenNumber)
                        End Try
                    End If

                ElseIf (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(3)) Then
                    Dim updateExistingInvoice As Boolean = RekylCommon.rs2("int_task") = 1

                    If updateExistingInvoice = True Then
                        supplierinvoice = invoiceConnector.Update(invoice)
                    Else
                        supplierinvoice = invoiceConnector.Create(invoice)

                        If (supplierinvoice.GivenNumber Is Nothing) Then
                            If invoiceConnector.HasError Then
                                Throw New Exception($"FORTNOX ERROR: Error on Insert / Update supplierinvoice: ({invoiceConnector.Error.Code}) - {invoiceConnector.Error.Message}")
                            Else
                                Throw New Exception($"FORTNOX ERROR: Kunde ej skapa leverantörsfaktura i Fortnox")
                            End If
                        End If
                        Dim sqlcommand_text As String = ""
                        sqlcommand_text = "update supplierinvoice set int_documentno = @documentno where id = @writebackid"
                        Try
                            query = New SqlCommand(sqlcommand_text, conn3)
                            query.Parameters.AddWithValue("@documentno", supplierinvoice.GivenNumber)
                            query.Parameters.AddWithValue("@writebackid", RekylCommon.rs2("int_writebackid"))
                            query.ExecuteNonQuery()
                        Catch e As Exception
                            Log.Error(e, "FORTNOX ERROR: Failed update document_no {givennumber} on supplierinvoice", supplierinvoice.GivenNumber)

                        End Try
                    End If
                End If

            End If

            ' Only logged here; whether the error stops the export is decided further down, after
            ' the file upload and bookkeeping.
            If invoiceConnector.HasError Then
                Serilog.Log.Error($"FORTNOX ERROR: Error on Insert / Update supplierinvoice: ({invoiceConnector.Error.Code}) - {invoiceConnector.Error.Message}")
            End If

            If Not supplierinvoice Is Nothing AndAlso Not invoiceConnector.HasError AndAlso Not IsDBNull(RekylCommon.rs2("int_writebackid")) Then
                ' För att inte kändena ska bli korrupta behöver man sync:a in pengabeloppen lokalt (i ZalsaLio)
                str_debugdata &= StoreSupplierinvoiceLocalSum(supplierinvoice, CInt(RekylCommon.rs2("int_writebackid")))
            End If

            ' VB string comparison treats Nothing as "", so an invoice sent without str_updateid
            ' takes the number Fortnox assigned, which the accrual below needs.
            If invoice.GivenNumber = "" Then
                invoice.GivenNumber = supplierinvoice.GivenNumber
            End If

            If useAccrual Then
                ' LocalCurrencyAccrual receives the sent and returned invoices, the accrual and
                ' the per-row amounts, and its result decides whether the accrual is created.
                Dim accrualCreate As Boolean = LocalCurrencyAccrual(externalSyncConfig, invoice, supplierinvoice, accrual, accrualRowAmounts, str_debugdata)

                If accrualCreate Then
                    ' The head was built before the number may have been known, so number and
                    ' description are set again here. A failed accrual create is only logged and
                    ' does not stop the export.
                    accrual.SupplierInvoiceNumber = invoice.GivenNumber
                    accrual.Description = $"Periodisering av leverantörsfaktura {invoice.GivenNumber}"
                    accrualConnector.Create(accrual)
                    If (accrualConnector.HasError) Then
                        Log.Error($"FORTNOX ERROR: Error on Insert supplierinvoiceAccruals: ({accrualConnector.Error.Code}) - {accrualConnector.Error.Message}")
                    End If
                    Log.Information($"Accrual created for supplierinvoice: {accrual.SupplierInvoiceNumber}")
                End If
            End If

            ' Also a file should be uploaded to the invoice
            Dim connectionConnector As New SupplierInvoiceFileConnectionConnector() With {
                .RequestXml = True,
                .ResponseXml = True
            }


            Dim archiveFile As Entities.File = Nothing

            ' Attachments are uploaded only for int_task 0 and only when Fortnox returned an
            ' invoice number. Errors anywhere in this block are logged and swallowed, so a missing
            ' PDF does not fail the export, even though upload and link errors also go through
            ' HandleSynkException.
            If RekylCommon.rs2("int_task") = 0 Then

                If Not supplierinvoice Is Nothing AndAlso Not supplierinvoice.GivenNumber Is Nothing Then

                    Try
                        'Check if file exists in db

                        Dim dbschema As SqlDataReader
                        ' When a supplierinvoice_blob table exists, the PDF is read from it by
                        ' int_supplierinvoice; otherwise it is read from bin_invoice on the
                        ' supplierinvoice row. The schema reader is closed first because a
                        ' SqlConnection without multiple active result sets allows only one open
                        ' reader.
                        Dim sqlcommand_1 = New SqlCommand("select * from information_schema.tables where table_name = 'supplierinvoice_blob'", conn3)
                        dbschema = sqlcommand_1.ExecuteReader()
                        Dim schemaexists As Boolean = dbschema.Read()
                        dbschema.Close()

                        Dim sqlCommandText As Object

                        If (Not schemaexists) Then
                            sqlCommandText = "select bin_invoice from supplierinvoice where id = @writebackid"
                        Else
                            sqlCommandText = "select bin_invoice from supplierinvoice_blob where int_supplierinvoice = @writebackid"
                        End If

                        Dim sqlcommand_2 = New SqlCommand(CStr(sqlCommandText), conn3)
                        sqlcommand_2.Parameters.AddWithValue("@writebackid", RekylCommon.rs2("int_writebackid").ToString.Trim())
                        Dim sqlReader = sqlcommand_2.ExecuteReader()

                        ' Each returned row rewrites the same temporary file, so when several blob
                        ' rows exist, the last one is uploaded.
                        Dim fileName = TEMP_FOLDER & "/supplierinvoice_" & supplierinvoice.GivenNumber & ".pdf"

                        Try
                            While sqlReader.Read()
                                Dim fileData = CType(sqlReader("bin_invoice"), Byte())
                                Using fs As FileStream = System.IO.File.Create(fileName)
                                    fs.Write(fileData, 0, fileData.Length)
                                End Using
                            End While
                        Finally
                            sqlReader.Close()
                        End Try

                        'Post file
                        Try
                            ' The file goes into the archive root folder for supplier invoices
                            ' before it can be linked.
                            Dim rootFolder As Folder = archiveConnector.Find(ArchiveConnector.RootFolder.Leverantörsfakturor)
                            archiveFile = archiveConnector.UploadFile(fileName, rootFolder.Id)

                            If archiveConnector.HasError Then
                                Dim exstring = "Error on upploading file/pdf data - externalSyncObjecttypeSupplierinvoice: " & archiveConnector.Error.Message.ToString()
                                RekylCommon.HandleSynkException(externalSyncConfig, exstring)
                                Throw New Exception(exstring)
                            End If

                            'To hook up attachment you need the file_id from the uploaded file
                            Dim fileConnection As New SupplierInvoiceFileConnection With {
                                .FileId = archiveFile.Id,
                                .SupplierInvoiceNumber = supplierinvoice.GivenNumber
                            }

                            connectionConnector.Create(fileConnection)
                        Finally
                            ' The temporary PDF is deleted even when the upload or link fails;
                            ' File.Delete does not throw for a file that was never written.
                            System.IO.File.Delete(fileName)
                        End Try

                        If connectionConnector.HasError Then
                            Dim exstring = "Error on connecting pdf with invoice - externalSyncObjecttypeSupplierinvoice: " & connectionConnector.Error.Message.ToString()
                            RekylCommon.HandleSynkException(externalSyncConfig, exstring)
                            Throw New Exception(exstring)
                        End If
                    Catch ex As Exception
                        Log.Error(ex, $"Error on adding file/pdf data - {ex.Message} - {ex.InnerException?.Message} - externalSyncObjecttypeSupplierinvoice: {Join(debugcollector.ToArray, vbNewLine)}")
                    End Try

                End If
            End If

            ' Bookkeeping depends only on Parameter10 and status 3, not on Parameter9, and uses
            ' the number Fortnox returned.
            If (RekylCommon.externalSyncConfig.Parameter10 = "1") And (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(3)) Then
                invoiceConnector.Bookkeep(supplierinvoice.GivenNumber)
                str_debugdata &= $"{vbNewLine} Supplierinvoice : Bookkept {vbNewLine}"
            End If


            ' An error left on invoiceConnector by its calls above stops the export with the debug
            ' text attached. Codes 2000755 and 2000416 are tolerated for statuses other than 3;
            ' for status 3 every error throws.
            If (invoiceConnector.HasError) AndAlso ((invoiceConnector.Error.Code <> "2000755" And invoiceConnector.Error.Code <> "2000416") Or (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(3))) Then
                Dim exstring = $"FORTNOX ERROR: ERROR with code {invoiceConnector.Error.Code} (type response) Fortnox 3 export externalSyncObjecttypeSupplierinvoice: {invoiceConnector.Error.Message}{vbNewLine}{str_debugdata}"
                RekylCommon.HandleSynkException(externalSyncConfig, exstring)
                Throw New Exception(exstring)
            End If

            If (RekylCommon.nodeContent(RekylCommon.rs2("str_data"), "int_status") = CStr(4)) Then
                ' For a cancel, the number is the one taken from str_updateid. Otherwise it is the
                ' number in Fortnox's response, converted from text to Integer implicitly.
                writebackvalue = invoice.GivenNumber
            Else
                writebackvalue = supplierinvoice.GivenNumber
            End If
        End If

        Return str_debugdata
    End Function

End Module

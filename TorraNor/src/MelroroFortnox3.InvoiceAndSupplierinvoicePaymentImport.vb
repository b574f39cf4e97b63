' Imports Fortnox customer invoices and supplier invoice payments into local tables, each
' procedure using its own Fortnox connector. Both procedures follow the same path: set
' credentials, read the resync flag and a date from initSync, page through the connector's Find
' results, fetch each item in full with Get, and then write it with an update-then-insert pair on
' the shared conn2 connection. The invoice import also splits each invoice into per-project
' amounts and downloads a PDF preview, which it stores through ImportInvoiceFileService. Each
' procedure calls RekylSyncHandler.UpdateSyncTime only when it reaches the end of its paging loop.
Imports System.IO
Imports ZalsaLio.Core.Services.ImportedSupplierInvoicePayment
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.Services

Partial Module MelroroFortnox3
	
	''' <summary>
	''' Pages through invoices from Fortnox and writes one imported_invoice row per project on each
	''' sent invoice. Each sent invoice's PDF copy is also stored. Normal runs update an
	''' existing row before inserting one; a resync always inserts.
	''' </summary>
	Private Sub InvokeFortnox3InvoiceImport(externalSyncConfig As ExternalSyncConfig)

        ' Credentials are set before the connector is created. The resync flag is then read from
        ' the module-level __global__externalSyncConfig, not from the parameter.
        SetConnectionCredentials(externalSyncConfig)
        dim resync As Boolean = __global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        ' initSync gets the resync flag and the table name. Its returned date is used only to set
        ' LastModified on normal runs.
        dim dtimeSync as date = initSync(resync, "imported_invoice")

        ' One connector serves the whole run for Find, Get and Preview. HasError is read right
        ' after each of those calls, so each error check belongs to the call just made.
        Dim connector As New InvoiceConnector

        ' Normal runs only fetch invoices modified since the time derived from the last
        ' sync. A resync fetches all of them.
        If Not resync Then
            connector.LastModified = ModiefiedTolerance(dtimeSync)
        End If

        connector.RequestXml = True
        connector.ResponseXml = True

        ' The same sort settings apply to every page request in the loop below.
        connector.SortBy = 2
        connector.SortOrder = 0
		
		' Pages are 1-based, because the counter is raised before each Find. The loop continues
		' while the page just read is below TotalPages: TotalPages 3 gives pages 1, 2 and 3, and a
		' result with 0 pages still makes one request.
		dim pageCounter as integer = 0
        dim counter as integer = 0
        Dim invoices As APILibrary.Entities.Invoices

        'Get the invoices
        Do
            pageCounter += 1

            connector.Page = pageCounter
            invoices = connector.Find()

            ' A failed page request ends the whole run through Exit Sub, so UpdateSyncTime at the
            ' end is skipped and the sync time stays unchanged.
            If connector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Invoice: " & connector.Error.Message)
                Exit Sub
            End If
	
			Dim total as integer = invoices.TotalResources

            ' Subset entries carry only summary fields, and Get below fetches the full invoice
            ' with its rows. Any exception while handling one invoice is caught at the end of this
            ' loop body and logged, and the loop then goes on with the next invoice.
            For Each invSubset In invoices.InvoiceSubset

                Try

                    Dim inv As APILibrary.Entities.Invoice = connector.Get(invSubset.DocumentNumber)

                    If connector.HasError Then

                        Log.Information($"Fortnox Error on import of invoice with DocumentNumber {invSubset.DocumentNumber}: {connector.Error.Message}")

                        Continue For 'Skip this one and continue
                    Else

                        ' Amounts arrive as text with a point as the decimal mark. The point is
                        ' swapped for a comma before CDbl, so the parse relies on a culture that
                        ' reads a comma as the decimal separator. Example: "1250.50" becomes
                        ' "1250,50", which is read as 1250.5.
                        Dim dblINVtotal As Double = CDbl(Replace(inv.Total, ".", ","))
                        Dim dblINVtotalToPay As Double = CDbl(Replace(inv.TotalToPay, ".", ","))

                        Dim strInvtotalproject As String = ""
                        ' Maps each project code to running totals under the keys "sum" (the
                        ' amount excluding VAT) and "vat" (the VAT percent applied to that
                        ' amount). Rows with no project, whether empty or Nothing, are pooled
                        ' under the empty-string key through If(row.Project, "").
                        Dim projectsums As New Dictionary(Of String, Dictionary(Of String, Double))
                        For Each row As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.InvoiceRow In inv.InvoiceRows
                            Try
                                ' TotalExcludingVAT is parsed here only for rows without a project
                                ' and with a non-empty amount. An unparsable value ends the whole
                                ' invoice through the Row loop error. A row counts if it has a
                                ' project or a non-zero amount.
                                If ((Not row.Project = "") And Not row.Project = Nothing) OrElse (Not row.TotalExcludingVAT = "" AndAlso Math.Abs(Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))) > 0.0) Then
                                    ' Example: a row for project "12" with TotalExcludingVAT
                                    ' "100.00" and VAT "25", followed by a row with "40.00" and
                                    ' "25", gives sum 140 and vat 35 under key "12".
                                    If Not projectsums.ContainsKey(If(row.Project, "")) Then
                                        Try
                                            projectsums.Add(If(row.Project, ""), New Dictionary(Of String, Double) From {
                                                {"sum", Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))},
                                                {"vat", Double.Parse(Replace(row.VAT, ".", ",")) / 100.0 * Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))}
                                                })
                                        Catch ex As Exception

                                            Throw New Exception("Summation initiation error", ex)

                                        End Try

                                    Else
                                        Try

                                            projectsums.Item(If(row.Project, "")).Item("sum") += Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))
                                            projectsums.Item(If(row.Project, "")).Item("vat") += Double.Parse(Replace(row.VAT, ".", ",")) / 100.0 * Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))
                                        Catch ex As Exception
                                            Throw New Exception("Summation error", ex)
                                        End Try
                                    End If
                                End If
                            Catch ex As Exception
                                ' The log entry written at the end of the invoice loop then
                                ' carries "Row loop error" as its message, with the parse failure
                                ' kept as the inner exception.
                                Throw New Exception("Row loop error", ex)
                            End Try
                        Next

                        Dim dblINVtotalVAT As Double = CDbl(Replace(inv.TotalVAT, ".", ","))
                        ' Cancelled and Sent are converted with CBool, so their text must be a
                        ' Boolean word or a number, or the invoice fails into the outer catch.
                        Dim blINVcanceled As Boolean = CBool(inv.Cancelled)
                        Dim blINVsent As Boolean = CBool(inv.Sent) Or CBool(invSubset.NoxFinans)    ' =true if the invoice is printed or mailed or if it is passed on to Nox Finans
                        'Skip invoices that have not been printed!

                        If projectsums.Count = 0 Then
                            ' An invoice with no counted rows writes nothing and stores no PDF,
                            ' because the project loop below has no entries. This log lists each
                            ' row's project and total to show why.
                            Log.Information($"Invoice not inserted: DocumentNumber = {inv.DocumentNumber} with rows {inv.InvoiceRows.Aggregate("", Function(sAcc, row) $"{sAcc} : Project = {row.Project}, Total = {row.Total}")}")
                        End If

                        ' Nothing is logged for unsent invoices; they simply produce no rows.
                        If blINVsent Then

                            ' Each project entry becomes its own database row and its own PDF
                            ' import. An invoice with two projects therefore downloads and imports
                            ' the same preview twice.
                            For Each projectsum In projectsums

                                Dim strINVtotalproject0 As String = projectsum.Key
                                Dim ssINVtotalproject0 As Double = projectsum.Value.Item("sum")

                                ' InvoiceType 3 gives "A". InvoiceType 0 gives "F" for a project
                                ' sum of zero or more and "K" below zero, so a project sum of -500
                                ' gives "K". Any other type leaves the code empty; this is logged,
                                ' and the row is still written.
                                Dim invoiceType As String = ""
                                If inv.InvoiceType = 3 Then 'Cash payed invoice (should not be inserted propably) 
                                    invoiceType = "A"
                                ElseIf inv.InvoiceType = 0 Then 'Credit invoice
                                    If ssINVtotalproject0 >= 0 Then
                                        invoiceType = "F"
                                    Else
                                        invoiceType = "K"
                                    End If
                                End If

                                If invoiceType = "" Then
                                    Log.Information("inv - doc#: " & inv.DocumentNumber & ", invoiceType: " & inv.InvoiceType)
                                End If

                                ' Cancellation zeroes only this project's dec_sum, after the sign
                                ' test above has already run on the original sum. dec_total and
                                ' dec_invoice_total still carry the invoice's parsed totals.
                                If blINVcanceled Then
                                    ssINVtotalproject0 = 0
                                End If

                                'Insert the invoice
                                Dim updatedRows As Integer = 0
                                Dim sql As String = ""

                                ' A resync skips the update, so updatedRows stays 0 and
                                ' a new row is always inserted.
                                If Not resync Then
                                    ' Rows are matched on document number, company and the three
                                    ' project segments. str_project is not part of this key and is
                                    ' written only on insert.
                                    sql = "update imported_invoice set " _
                                            & "time_invoicedate = @time_invoicedate, " _
                                            & "str_due_date = @str_due_date, " _
                                            & "str_customername = @str_customername, " _
                                            & "str_invoicetype = @str_invoicetype, " _
                                            & "dec_sum = @dec_sum, " _
                                            & "dec_total = @dec_total, " _
                                            & "int_canceled = @int_canceled, " _
                                            & "dec_invoice_total = @dec_invoice_total " _
                                            & "where int_documentno = @int_documentno " _
                                            & "and int_company = @int_company " _
                                            & "and int_project0 = @int_project0 " _
                                            & "and int_project1 = @int_project1 " _
                                            & "and int_project2 = @int_project2"

                                    ' query and conn2 are module-level members, and the supplier
                                    ' payment import below uses them too. Each statement gets a
                                    ' fresh SqlCommand, and ExecuteNonQuery needs conn2 to be open
                                    ' at this point.
                                    query = New SqlClient.SqlCommand(sql, conn2)

                                    ' Dates are stored as the text of CDate(...).ToString(), which
                                    ' follows the current culture, cut to 20 characters. The
                                    ' insert below does the same.
                                    query.Parameters.AddWithValue("@time_invoicedate", Left(CDate(inv.InvoiceDate).ToString(), 20))
                                    query.Parameters.AddWithValue("@str_due_date", Left(CDate(inv.DueDate).ToString(), 20))
                                    ' The customer name is cut to FortnoxProjectLeaderMaxLength
                                    ' characters.
                                    query.Parameters.AddWithValue("@str_customername", Left(inv.CustomerName, FortnoxProjectLeaderMaxLength))
                                    query.Parameters.AddWithValue("@str_invoicetype", Left(invoiceType, 10))
                                    query.Parameters.AddWithValue("@dec_sum", ssINVtotalproject0)
                                    query.Parameters.AddWithValue("@dec_total", dblINVtotal)
                                    query.Parameters.AddWithValue("@int_canceled", If(blINVcanceled, 1, 0))
                                    query.Parameters.AddWithValue("@dec_invoice_total", dblINVtotalToPay)
                                    query.Parameters.AddWithValue("@int_documentno", toSQLint(inv.DocumentNumber))
                                    query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                                    ' getProjectSegments is called with indexes 0, 1 and 2 on the
                                    ' project key. This includes the empty key used for rows
                                    ' without a project.
                                    query.Parameters.AddWithValue("@int_project0", getProjectSegments(strINVtotalproject0, 0))
                                    query.Parameters.AddWithValue("@int_project1", getProjectSegments(strINVtotalproject0, 1))
                                    query.Parameters.AddWithValue("@int_project2", getProjectSegments(strINVtotalproject0, 2))

                                    ' The returned row count decides below whether an insert
                                    ' follows.
                                    updatedRows = query.ExecuteNonQuery()
                                End If


                                ' If the update matched no row, or it was skipped in a resync,
                                ' the invoice is inserted instead.
                                If updatedRows = 0 Then
                                    ' Unlike the update, the insert also stores the full project
                                    ' key in str_project.
                                    sql = "INSERT INTO imported_invoice (int_documentno, int_company, " _
                                            & "time_invoicedate, " _
                                            & "str_due_date, " _
                                            & "str_customername, " _
                                            & "str_invoicetype, " _
                                            & "dec_sum, dec_total, dec_invoice_total, " _
                                            & "int_canceled, " _
                                            & "int_project0, " _
                                            & "int_project1, " _
                                            & "int_project2, " _
                                            & "str_project" _
                                            & ") values (@int_documentno, @int_company, " _
                                            & "@time_invoicedate, " _
                                            & "@str_due_date, " _
                                            & "@str_customername, " _
                                            & "@str_invoicetype, " _
                                            & "@dec_sum, " _
                                            & "@dec_total, " _
                                            & "@dec_invoice_total, " _
                                            & "@int_canceled, " _
                                            & "@int_project0, " _
                                            & "@int_project1, " _
                                            & "@int_project2, " _
                                            & "@str_project)"

                                    query = New SqlClient.SqlCommand(sql, conn2)

                                    query.Parameters.AddWithValue("@int_documentno", toSQLint(inv.DocumentNumber))
                                    query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                                    query.Parameters.AddWithValue("@time_invoicedate", Left(CDate(inv.InvoiceDate).ToString(), 20))
                                    query.Parameters.AddWithValue("@str_due_date", Left(CDate(inv.DueDate).ToString(), 20))
                                    query.Parameters.AddWithValue("@str_customername", Left(inv.CustomerName, FortnoxProjectLeaderMaxLength))
                                    query.Parameters.AddWithValue("@str_invoicetype", Left(invoiceType, 10))
                                    query.Parameters.AddWithValue("@dec_sum", ssINVtotalproject0)
                                    query.Parameters.AddWithValue("@dec_total", dblINVtotal)
                                    query.Parameters.AddWithValue("@dec_invoice_total", dblINVtotalToPay)
                                    query.Parameters.AddWithValue("@int_canceled", If(blINVcanceled, 1, 0))
                                    query.Parameters.AddWithValue("@int_project0", getProjectSegments(strINVtotalproject0, 0))
                                    query.Parameters.AddWithValue("@int_project1", getProjectSegments(strINVtotalproject0, 1))
                                    query.Parameters.AddWithValue("@int_project2", getProjectSegments(strINVtotalproject0, 2))
                                    query.Parameters.AddWithValue("@str_project", strINVtotalproject0)

                                    updatedRows = query.ExecuteNonQuery()
                                End If

                                ' After an insert, the count is the insert's own count. This
                                ' warning therefore mainly reports an update whose key matched
                                ' more than one row; those rows are still updated.
                                If updatedRows > 1 Then
                                    Log.Information("WARNING! externalSyncImportFortnox3Invoice: updatedRows = " & updatedRows & " on " & sql)
                                End If

                                Try

                                    ' The PDF goes to a fortnox folder under TEMP_FOLDER and is
                                    ' named by document number. Every project pass of the same
                                    ' invoice therefore reuses one path.
                                    Dim strFortnoxPDFDir As String = Path.Combine(TEMP_FOLDER, "fortnox")
                                    Dim strFortnoxPDFFilePath As String = Path.Combine(strFortnoxPDFDir, $"{inv.DocumentNumber}.pdf")
                                    If Not Directory.Exists(strFortnoxPDFDir) Then Directory.CreateDirectory(strFortnoxPDFDir)
                                    ' Any older file is removed first, so the File.Exists check
                                    ' after Preview can only find a file written by this call.
                                    If File.Exists(strFortnoxPDFFilePath) Then File.Delete(strFortnoxPDFFilePath)

                                    ' Preview writes the PDF to the given path. Success is judged
                                    ' by HasError and by the file being present afterwards.
                                    connector.Preview(inv.DocumentNumber, strFortnoxPDFFilePath)

                                    If connector.HasError Then
                                        Log.Error("ERROR externalSyncImportFortnox3Invoice: {FortnoxError}", connector.Error.Message)
                                    ElseIf Not File.Exists(strFortnoxPDFFilePath) Then
                                        Log.Error("ERROR externalSyncImportFortnox3Invoice: Invoice file wasn't saved to disk ({Path})", strFortnoxPDFFilePath)
                                    Else
                                        ' A repository and a service are built anew for each
                                        ' stored PDF, from the module's systemid and dsn.
                                        Dim invoiceRepository = New ZalsaLio.Infrastructure.ImportedInvoiceFile.ImportInvoiceFileRepository(New ZalsaLio.Core.SharedKernel.Configuration.SystemOptions() With {
                                                                                                        .SystemId = systemid,
                                                                                                        .DatabaseConnectionString = dsn})
                                        Dim invoiceService = New ZalsaLio.Services.ImportedInvoiceFile.ImportInvoiceFileService(invoiceRepository)

                                        ' CompanyId comes from the parameter here, while the SQL
                                        ' above uses __global__externalSyncConfig.Company.
                                        ' Integer.Parse throws on a non-numeric document number,
                                        ' and that exception lands in the catch below.
                                        Dim importedInvoiceFile As New Fortnox3ImportedInvoiceFileModel() With
                                        {
                                            .Invoice = System.IO.File.ReadAllBytes(strFortnoxPDFFilePath),
                                            .CompanyId = externalSyncConfig.Company,
                                            .DocumentNumber = Integer.Parse(inv.DocumentNumber)
                                        }
                                        invoiceService.Import(importedInvoiceFile)

                                        ' The temp file is removed only after a successful import.
                                        ' If Import throws, the file stays until the next pass for
                                        ' that document number deletes it before calling Preview.
                                        If File.Exists(strFortnoxPDFFilePath) Then
                                            File.Delete(strFortnoxPDFFilePath)
                                        End If
                                    End If

                                Catch ex As Exception
                                    ' PDF failures are logged here but do not undo the row written
                                    ' above, and the loop goes on with the next project entry.
                                    Log.Error(ex, ex.Message)
                                    Log.Information(ex.StackTrace)
                                End Try

                            Next
                        End If
                    End If

                Catch ex As Exception
                    ' Errors from Get-free failures such as parsing, SQL or CBool land here. They
                    ' skip the rest of this invoice, including any project rows not yet written.
                    Log.Error(ex, $"ERROR externalSyncImportFortnox3Invoice: DocumentNumber {invSubset.DocumentNumber}: {ex.Message}")
                End Try
                ' The counter advances for every invoice, including skipped and failed ones.
                counter += 1
            Next

        Loop While pageCounter < toSQLint(invoices.TotalPages)
        ' This line is reached only when every page was fetched. Per-invoice failures logged above
        ' do not prevent it.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)

    End Sub
	
	''' <summary>
	''' Pages through supplier invoice payments and writes one imported_supplierinvoice_payment row
	''' per payment. Normal runs update before inserting; a resync always inserts.
	''' </summary>
	Private Sub InvokeFortnox3SupplierinvoicePaymentImport(externalSyncConfig As ExternalSyncConfig)

        ' Setup follows the same order as the invoice import, and resync again comes from
        ' __global__externalSyncConfig.
        SetConnectionCredentials(externalSyncConfig)
        dim resync As Boolean = __global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        dim dtimeSync as date = initSync(resync, "imported_supplierinvoice_payment")


        ' No sort settings are set on this connector.
        Dim connector As New SupplierInvoicePaymentConnector
        ' Normal runs only fetch payments modified since the time derived from the last
        ' sync.
        If Not resync Then
            connector.LastModified = ModiefiedTolerance(dtimeSync)
        End If

        connector.RequestXml = True
        connector.ResponseXml = True

		' Paging works as in the invoice import: pages start at 1, and at least one page is always
		' requested.
		dim pageIndex as integer = 0
        dim counter as integer = 0
        Dim supplierinvoicesPayment As APILibrary.Entities.SupplierInvoicePayments
        'Get the invoices
        Do 
            pageIndex += 1

            connector.Page = pageIndex
            supplierinvoicesPayment = connector.Find()

            ' As with invoices, a failed page request ends the run before UpdateSyncTime.
            If connector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3SupplierinvoicePayment: " & connector.Error.Message)
                Exit Sub
            End If
	
			Dim total as integer = supplierinvoicesPayment.TotalResources

            ' No Try wraps a payment, so an exception from parsing or SQL leaves the whole sub and
            ' UpdateSyncTime is not reached. Only Get errors reported through HasError are skipped
            ' one payment at a time.
            For Each supplierinvoicePaymentSubset In supplierinvoicesPayment.SupplierInvoicePaymentSubset

                Dim supplierinvoicePayment As APILibrary.Entities.SupplierInvoicePayment

                supplierinvoicePayment = connector.Get(supplierinvoicePaymentSubset.Number)

                If connector.HasError Then
                    Log.Information($"Fortnox Error on import of supplier invoice payment with Number {supplierinvoicePaymentSubset.Number}: {connector.Error.Message}")
                    Continue For
                End If

                ' An empty AmountCurrency yields Nothing, which CDbl turns into 0. Otherwise the
                ' point is swapped for a comma as in the invoice import, so "980.00" gives 980.
                Dim dblINVtotal As Double = CDbl(If(supplierinvoicePayment.AmountCurrency = "", Nothing, CDbl(Replace(supplierinvoicePayment.AmountCurrency, ".", ","))))
                ' The payment's Number serves as int_rownum, which is part of the row key. CInt
                ' throws on a non-numeric value.
                Dim intpaymentrow As Integer = CInt(supplierinvoicePayment.Number)

                'Insert the invoice
                Dim updatedRows As Integer = 0

                Dim sql As String = ""
                If Not resync Then

                    ' Only the amount and the payment date change on update. The key is invoice
                    ' number, company and payment number, so each payment maps to one row per
                    ' invoice.
                    sql = "update imported_supplierinvoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_documentno = @int_documentno and int_company = @int_company and int_rownum = @int_rownum"

                    query = New SqlClient.SqlCommand(sql, conn2)

                    query.Parameters.AddWithValue("@dec_sum", dblINVtotal)
                    ' PaymentDate, InvoiceNumber and Company are passed as the entity and config
                    ' give them, without the toSQLint conversion used in the invoice import.
                    query.Parameters.AddWithValue("@time_payment_date", supplierinvoicePayment.PaymentDate)
                    query.Parameters.AddWithValue("@int_documentno", supplierinvoicePayment.InvoiceNumber)
                    query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                    query.Parameters.AddWithValue("@int_rownum", intpaymentrow)

                    updatedRows = query.ExecuteNonQuery()
                End If


                ' If no existing row matched, or a resync skipped the update, the payment is
                ' inserted.
                If updatedRows = 0 Then

                    ' This runs when no existing row matched or a resync skipped the update. The
                    ' inserted row holds the same five values used by the update.
                    sql = "insert into imported_supplierinvoice_payment (int_company, dec_sum, int_documentno, time_payment_date, int_rownum) values (@int_company, @dec_sum, @int_documentno, @time_payment_date, @int_rownum)"

                    query = New SqlClient.SqlCommand(sql, conn2)

                    query.Parameters.AddWithValue("@dec_sum", dblINVtotal)
                    query.Parameters.AddWithValue("@time_payment_date", supplierinvoicePayment.PaymentDate)
                    query.Parameters.AddWithValue("@int_documentno", supplierinvoicePayment.InvoiceNumber)
                    query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                    query.Parameters.AddWithValue("@int_rownum", intpaymentrow)


                    updatedRows = query.ExecuteNonQuery()
                End If

                ' As in the invoice import, a count above 1 can only come from the update matching
                ' several rows.
                If (updatedRows > 1) Then
                    Log.Information("WARNING! externalSyncImportFortnox3SupplierinvoicePaymet: updatedRows = " & updatedRows & " on " & sql)
                End If

                counter += 1

  
            Next

        Loop While pageIndex < toSQLint(supplierinvoicesPayment.TotalPages)
        ' This line is reached only after every page has been processed without an exception or a
        ' page error.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)

    End Sub
	
End Module

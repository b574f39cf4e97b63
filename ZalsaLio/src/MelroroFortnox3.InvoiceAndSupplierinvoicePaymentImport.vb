' Pulls customer invoices and supplier invoice payments from the Fortnox API into the
' imported_invoice and imported_supplierinvoice_payment tables. Both routines follow the same
' path: set credentials, choose full or incremental import from the shared sync config, page
' through Find results, fetch each record with Get, then update the matching table row or insert a
' new one. Customer invoices are also split by project, written only once sent, and have their PDF
' preview downloaded to a temp folder and stored through the imported invoice file service. The
' sync time is advanced after each record.
Imports Serilog
Imports ZalsaLio.Core.SharedKernel.Configuration
Imports ZalsaLio.Core.Services.ImportedInvoiceFile
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort
Imports ZalsaLio.Infrastructure.ImportedInvoiceFile
Imports ZalsaLio.Services.ImportedInvoiceFile
Imports System.IO

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Imports sent customer invoices one row per project. Each invoice is fetched in full, its
    ''' rows are summed by project, and each project sum is upserted on document number, company and
    ''' project segments. After that the invoice PDF is stored.
    ''' </summary>
    Private Sub InvokeFortnox3InvoiceImport(ByVal externalSyncConfig As ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        Dim lastmodified As Date
        ' The full-import flag comes from the shared __global__externalSyncConfig, not from the
        ' parameter. Status 2 means full import.
        Dim isFullImport As Boolean = __global__externalSyncConfig.Status = 2
        ' initSync returns the last sync time. It is only used to filter an incremental run.
        lastmodified = initSync(isFullImport, "imported_invoice")

        Dim fortnoxConnector As InvoiceConnector = New InvoiceConnector
        Dim invoices As Invoices
        Dim invoice As Invoice
        ' Incremental runs ask only for invoices changed since the last sync, passed through
        ' ModiefiedTolerance. A full import leaves LastModified unset and so reads every invoice.
        If isFullImport = False Then fortnoxConnector.LastModified = ModiefiedTolerance(lastmodified)
        fortnoxConnector.RequestXml = True
        fortnoxConnector.ResponseXml = True
        fortnoxConnector.SortBy = By.Invoice.CustomerNumbers
        fortnoxConnector.SortOrder = Order.ascending
        Dim pagecount As Integer = 0
        Dim resourcecount As Integer = 0
        Dim hasInvoiceError As Boolean = False

        ' Pages are numbered from 1, so the counter is incremented before the first Find. The loop
        ' ends once the counter reaches TotalPages. If TotalPages is zero or one, only the first
        ' page is read.
        Do
            pagecount += 1
            fortnoxConnector.Page = pagecount
            invoices = fortnoxConnector.Find()
            ' A paging error ends the whole run at once. Invoices already handled on earlier pages
            ' keep their stored rows and sync time.
            If fortnoxConnector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Invoice: " & fortnoxConnector.Error.Message)
                Exit Sub
            End If

            Dim abc As Integer = invoices.TotalResources

            For Each invoiceSubset As InvoiceSubset In invoices.InvoiceSubset
                Try
                    invoice = fortnoxConnector.Get(invoiceSubset.DocumentNumber)
                    ' Continue For skips the counter and sync-time step for this invoice. It does
                    ' not set hasInvoiceError, so later invoices in the run still advance the sync
                    ' time.
                    If fortnoxConnector.HasError Then
                        Log.Information($"Fortnox Error on import of invoice with DocumentNumber {invoiceSubset.DocumentNumber}: {fortnoxConnector.Error.Message}")
                        Continue For
                    End If

                    ' Periods are swapped for commas before CDbl, matching a current culture that
                    ' uses a comma as its decimal separator. The same swap is applied to every
                    ' amount parsed below.
                    Dim total As Double = CDbl(Replace(invoice.Total, ".", ","))
                    Dim totaltopay As Double = CDbl(Replace(invoice.TotalToPay, ".", ","))
                    Dim sProject As String = ""

                    ' Maps a project key to a running "sum" of TotalExcludingVAT and a running
                    ' "vat" amount for the rows of that project.
                    Dim dicProjectRowsums As Dictionary(Of String, Dictionary(Of String, Double)) = New Dictionary(Of String, Dictionary(Of String, Double))
                    Try
                        For Each row As InvoiceRow In invoice.InvoiceRows
                            ' And binds tighter than Or, and neither short-circuits. A row counts
                            ' when it has a non-empty project or a non-zero total. A row with an
                            ' empty project but a non-zero total is therefore grouped under the
                            ' empty key.
                            If row.Project <> "" And row.Project Is Nothing = False Or System.Math.Abs(Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))) > 0 Then
                                If Not dicProjectRowsums.ContainsKey(row.Project) Then
                                    Try
                                        ' The first row seen for a project seeds both totals. For
                                        ' example, a row with TotalExcludingVAT "100.00" and VAT
                                        ' "25" starts sum 100 and vat 25.
                                        dicProjectRowsums.Add(
                                        row.Project,
                                        New Dictionary(Of String, Double) From {
                                        {"sum", Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))},
                                        {"vat", (Double.Parse(Replace(row.VAT, ".", ",")) / 100D) * Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))}
                                        }
                                    )
                                    Catch ex As Exception
                                        Throw New Exception("Summation initiation error", ex)
                                    End Try
                                Else
                                    Try
                                        ' Later rows of the same project add on. A second row of
                                        ' "-20.00" at VAT "25" leaves that project at sum 80 and
                                        ' vat 20.
                                        dicProjectRowsums(row.Project)("sum") += Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))
                                        dicProjectRowsums(row.Project)("vat") += (Double.Parse(Replace(row.VAT, ".", ",")) / 100D) * Double.Parse(Replace(row.TotalExcludingVAT, ".", ","))
                                    Catch ex As Exception
                                        Throw New Exception("Summation error", ex)
                                    End Try
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ' Every parse or summation failure is rethrown wrapped. The outer Catch
                        ' logs it against the document number and stops the sync time from
                        ' advancing.
                        Throw New Exception("Row loop error", ex)
                    End Try
                    Dim totalvat As String = Replace(invoice.TotalVAT, ".", ",")
                    Dim cancelled As Boolean = Boolean.Parse(invoice.Cancelled)
                    ' An invoice counts as sent if Fortnox marks it sent or its list entry has
                    ' NoxFinans set. Both values are text that Boolean.Parse must read as True or
                    ' False.
                    Dim sent As Boolean = Boolean.Parse(invoice.Sent) Or Boolean.Parse(invoiceSubset.NoxFinans)

                    ' No row qualified for a project, so nothing is stored for this invoice. Its
                    ' rows are logged so the skip can be traced.
                    If dicProjectRowsums.Count = 0 Then
                        Dim rowinfo As String = invoice.InvoiceRows.Aggregate("",
                            Function(sAcc As String, row As InvoiceRow)
                                Return String.Format("{0} : Project = {1}, Total = {2}", sAcc, row.Project, row.Total)
                            End Function
                        )

                        Log.Information($"Invoice not inserted: DocumentNumber = {invoice.DocumentNumber} with rows {rowinfo}")

                    End If

                    ' Unsent invoices are read but never written. They are picked up on a later
                    ' run once they change in Fortnox.
                    If sent Then
                        For Each itm As KeyValuePair(Of String, Dictionary(Of String, Double)) In dicProjectRowsums
                            sProject = itm.Key
                            Dim dSum As Double = itm.Value("sum")
                            Dim invoicetype As String = ""
                            ' Interest invoices are typed "A". Ordinary invoices are typed by the
                            ' sign of this project's sum: 80 gives "F" and -80 gives "K". Any
                            ' other invoice type stays empty and is logged, but is still stored.
                            If invoice.InvoiceType = Connectors.InvoiceConnector.InvoiceType.INTRESTINVOICE Then
                                invoicetype = "A"
                            ElseIf invoice.InvoiceType = Connectors.InvoiceConnector.InvoiceType.INVOICE Then
                                If dSum >= 0 Then invoicetype = "F" Else invoicetype = "K"
                            End If
                            If invoicetype = "" Then
                                Log.Information("inv - doc#: " & invoice.DocumentNumber & ", invoiceType: " & invoice.InvoiceType)
                            End If
                            ' A cancelled invoice is stored with a zero project sum, and the
                            ' canceled flag is set. dec_total and dec_invoice_total still carry
                            ' the invoice totals.
                            If cancelled Then dSum = 0
                            Dim affectedRows As Integer = 0
                            Dim sqlstmt As String = ""
                            ' Only incremental runs try an update first. A full import goes
                            ' straight to insert.
                            If isFullImport = False Then
                                ' The update matches on document number, company and the three
                                ' project segments. It leaves str_project unchanged; only the
                                ' insert sets it.
                                sqlstmt = "update imported_invoice set time_invoicedate = @time_invoicedate, str_due_date = @str_due_date, str_customername = @str_customername, str_invoicetype = @str_invoicetype, dec_sum = @dec_sum, dec_total = @dec_total, int_canceled = @int_canceled, dec_invoice_total = @dec_invoice_total where int_documentno = @int_documentno and int_company = @int_company and int_project0 = @int_project0 and int_project1 = @int_project1 and int_project2 = @int_project2"
                                query = New SqlClient.SqlCommand(sqlstmt, conn2)
                                query.Parameters.AddWithValue("@time_invoicedate", Left(invoice.InvoiceDate.ToString, 20))
                                query.Parameters.AddWithValue("@str_due_date", Left(invoice.DueDate.ToString, 20))
                                query.Parameters.AddWithValue("@str_customername", Left(invoice.CustomerName, FortnoxProjectLeaderMaxLength))
                                query.Parameters.AddWithValue("@str_invoicetype", Left(invoicetype, 10))
                                query.Parameters.AddWithValue("@dec_sum", dSum)
                                query.Parameters.AddWithValue("@dec_total", total)
                                query.Parameters.AddWithValue("@int_canceled", If(cancelled, 1, 0))
                                query.Parameters.AddWithValue("@dec_invoice_total", totaltopay)
                                query.Parameters.AddWithValue("@int_documentno", toSQLint(invoice.DocumentNumber))
                                query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                                query.Parameters.AddWithValue("@int_project0", getProjectSegments(sProject, 0))
                                query.Parameters.AddWithValue("@int_project1", getProjectSegments(sProject, 1))
                                query.Parameters.AddWithValue("@int_project2", getProjectSegments(sProject, 2))
                                affectedRows = query.ExecuteNonQuery()
                            End If

                            ' Zero affected rows means either a full import or no existing row for
                            ' this invoice and project. In both cases a new row is inserted.
                            If affectedRows = 0 Then
                                sqlstmt = "INSERT INTO imported_invoice (int_documentno, int_company, time_invoicedate, str_due_date, str_customername, str_invoicetype, dec_sum, dec_total, dec_invoice_total, int_canceled, int_project0, int_project1, int_project2, str_project) values (@int_documentno, @int_company, @time_invoicedate, @str_due_date, @str_customername, @str_invoicetype, @dec_sum, @dec_total, @dec_invoice_total, @int_canceled, @int_project0, @int_project1, @int_project2, @str_project)"
                                query = New SqlClient.SqlCommand(sqlstmt, conn2)
                                query.Parameters.AddWithValue("@int_documentno", toSQLint(invoice.DocumentNumber))
                                query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                                query.Parameters.AddWithValue("@time_invoicedate", Left(invoice.InvoiceDate.ToString, 20))
                                query.Parameters.AddWithValue("@str_due_date", Left(invoice.DueDate.ToString, 20))
                                query.Parameters.AddWithValue("@str_customername", Left(invoice.CustomerName, FortnoxProjectLeaderMaxLength))
                                query.Parameters.AddWithValue("@str_invoicetype", Left(invoicetype, 10))
                                query.Parameters.AddWithValue("@dec_sum", dSum)
                                query.Parameters.AddWithValue("@dec_total", total)
                                query.Parameters.AddWithValue("@dec_invoice_total", totaltopay)
                                query.Parameters.AddWithValue("@int_canceled", If(cancelled, 1, 0))
                                query.Parameters.AddWithValue("@int_project0", getProjectSegments(sProject, 0))
                                query.Parameters.AddWithValue("@int_project1", getProjectSegments(sProject, 1))
                                query.Parameters.AddWithValue("@int_project2", getProjectSegments(sProject, 2))
                                query.Parameters.AddWithValue("@str_project", sProject)
                                affectedRows = query.ExecuteNonQuery()
                            End If

                            ' More than one affected row means several stored rows share this
                            ' document, company and project key. They are all updated, and a
                            ' warning is logged.
                            If affectedRows > 1 Then
                                Log.Information("WARNING! externalSyncImportFortnox3Invoice: updatedRows = " & affectedRows & " on " & sqlstmt)
                            End If

                            ' Runs inside the per-project loop, so an invoice split over several
                            ' projects has its PDF fetched and imported once per project. A
                            ' failure here is logged but does not mark the invoice as failed.
                            Try
                                Dim folderPath As String = Path.Combine(
                                    TEMP_FOLDER,
                                    "fortnox"
                                )

                                Dim filePath As String = Path.Combine(
                                    folderPath,
                                    $"{invoice.DocumentNumber}.pdf"
                                )

                                ' Check if folders and files exist and remove if applicable
                                If Not Directory.Exists(folderPath) Then
                                    Directory.CreateDirectory(folderPath)
                                End If

                                ' A leftover file of the same name is removed first, so the
                                ' existence check after Preview only passes for a file written by
                                ' this call.
                                If File.Exists(filePath) Then
                                    File.Delete(filePath)
                                End If

                                ' Get invoice file
                                fortnoxConnector.Preview(invoice.DocumentNumber, filePath)

                                ' If Preview reports an error or writes no file, the import is
                                ' skipped and only logged.
                                If fortnoxConnector.HasError Then
                                    Log.Error("ERROR externalSyncImportFortnox3Invoice: {FortnoxError}", fortnoxConnector.Error.Message)
                                ElseIf Not File.Exists(filePath) Then
                                    Log.Error("ERROR externalSyncImportFortnox3Invoice: Invoice file wasn't saved to disk ({Path})", filePath)
                                Else

                                    ' A new repository and service are built for each file, using
                                    ' the module's systemid and dsn. The PDF bytes are stored
                                    ' under the sync company and the numeric document number.
                                    Dim importInvoiceFileRepository = New ImportInvoiceFileRepository(
                                        New SystemOptions With {.SystemId = systemid, .DatabaseConnectionString = dsn}
                                    )
                                    Dim importInvoiceFileService = New ImportInvoiceFileService(importInvoiceFileRepository)

                                    importInvoiceFileService.Import(
                                        New Fortnox3ImportedInvoiceFileModel With {
                                            .Invoice = File.ReadAllBytes(filePath),
                                            .CompanyId = externalSyncConfig.Company,
                                            .DocumentNumber = Integer.Parse(invoice.DocumentNumber)
                                        }
                                    )

                                    ' Remove file after importing
                                    If File.Exists(filePath) Then
                                        ' The temp copy is deleted once imported. A file left by a
                                        ' failed import is removed at the start of the next
                                        ' attempt for the same document.
                                        File.Delete(filePath)
                                    End If
                                End If
                            Catch ex As Exception
                                Log.Error(ex, ex.Message)
                                Log.Information(ex.StackTrace)
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    ' Any failure while reading, summing or storing this invoice lands here. The
                    ' run continues with the next invoice, but hasInvoiceError stays set for the
                    ' rest of the run.
                    Log.Error(ex, $"ERROR externalSyncImportFortnox3Invoice: DocumentNumber {invoiceSubset.DocumentNumber}: {ex.Message}")
                    hasInvoiceError = True
                End Try
                resourcecount += 1
                ' The sync time advances after each invoice rather than once at the end, so an
                ' aborted run keeps the progress made so far. It stops advancing once an invoice
                ' fails to store, so that invoice is fetched again on the next run.
                If Not hasInvoiceError Then UpdateSyncTime(externalSyncConfig)
            Next
        Loop While pagecount < toSQLint(invoices.TotalPages)
    End Sub

    ''' <summary>
    ''' Imports supplier invoice payments, one table row per payment number. Rows are upserted on
    ''' invoice number, company and payment number. There is no per-record Try, so an exception in
    ''' parsing or SQL ends the run.
    ''' </summary>
    Private Sub InvokeFortnox3SupplierinvoicePaymentImport(ByVal externalSyncConfig As ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        Dim lastmodified As Date
        Dim isFullImport As Boolean = __global__externalSyncConfig.Status = 2
        ' The full-import decision and the last sync time work as in the customer invoice import,
        ' but track the imported_supplierinvoice_payment table.
        lastmodified = initSync(isFullImport, "imported_supplierinvoice_payment")

        Dim fortnoxConnector As SupplierInvoicePaymentConnector = New SupplierInvoicePaymentConnector
        ' Only an incremental run filters by modification time. A full import reads every payment.
        If isFullImport = False Then fortnoxConnector.LastModified = ModiefiedTolerance(lastmodified)
        fortnoxConnector.RequestXml = True
        fortnoxConnector.ResponseXml = True
        Dim pagecount As Integer = 0
        Dim resourcecount As Integer = 0
        Dim invoices As SupplierInvoicePayments
        Do
            pagecount += 1
            fortnoxConnector.Page = pagecount
            invoices = fortnoxConnector.Find()
            ' A paging error ends the run. Payments stored on earlier pages keep their rows and
            ' sync time.
            If fortnoxConnector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3SupplierinvoicePayment: " & fortnoxConnector.Error.Message)
                Exit Sub
            End If

            Dim abc As Integer = invoices.TotalResources

            For Each invoicesubset As SupplierInvoicePaymentSubset In invoices.SupplierInvoicePaymentSubset
                Dim invoice As SupplierInvoicePayment

                invoice = fortnoxConnector.Get(invoicesubset.Number)
                ' A failed fetch skips only this payment. The sync time is not advanced for it,
                ' though the next successful payment advances it past this one.
                If fortnoxConnector.HasError Then
                    Log.Error($"ERROR externalSyncImportFortnox3SupplierinvoicePayment: Number {invoicesubset.Number}: {fortnoxConnector.Error.Message}")
                    Continue For
                End If
                ' An empty AmountCurrency becomes Nothing, which the Double-typed If turns into 0.
                ' For example, "" stores 0, while "1250.50" is parsed as 1250,50.
                Dim amount As Double = CDbl(If(invoice.AmountCurrency = "", Nothing, CDbl(Replace(invoice.AmountCurrency, ".", ","))))
                ' The payment number is stored as int_rownum. Together with invoice number and
                ' company, it identifies the row to update.
                Dim rownum As Integer = CInt(invoice.Number)
                Dim affectedRows As Integer = 0
                Dim sqlstmt As String = ""

                ' Incremental runs update an existing payment's amount and date first. A full
                ' import skips this and always inserts.
                If isFullImport = False Then
                    sqlstmt = "update imported_supplierinvoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_documentno = @int_documentno and int_company = @int_company and int_rownum = @int_rownum"
                    query = New SqlClient.SqlCommand(sqlstmt, conn2)
                    query.Parameters.AddWithValue("@dec_sum", amount)
                    query.Parameters.AddWithValue("@time_payment_date", invoice.PaymentDate)
                    query.Parameters.AddWithValue("@int_documentno", invoice.InvoiceNumber)
                    query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                    query.Parameters.AddWithValue("@int_rownum", rownum)
                    affectedRows = query.ExecuteNonQuery()
                End If

                ' Zero affected rows means either a full import or a payment not yet stored, so a
                ' new row is inserted with the same values.
                If affectedRows = 0 Then
                    sqlstmt = "insert into imported_supplierinvoice_payment (int_company, dec_sum, int_documentno, time_payment_date, int_rownum) values (@int_company, @dec_sum, @int_documentno, @time_payment_date, @int_rownum)"
                    query = New SqlClient.SqlCommand(sqlstmt, conn2)
                    query.Parameters.AddWithValue("@dec_sum", amount)
                    query.Parameters.AddWithValue("@time_payment_date", invoice.PaymentDate)
                    query.Parameters.AddWithValue("@int_documentno", invoice.InvoiceNumber)
                    query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                    query.Parameters.AddWithValue("@int_rownum", rownum)
                    affectedRows = query.ExecuteNonQuery()
                End If

                ' More than one affected row means duplicate keys in the table. All of them were
                ' updated, and a warning is logged.
                If affectedRows > 1 Then
                    Log.Information("WARNING! externalSyncImportFortnox3SupplierinvoicePaymet: updatedRows = " & affectedRows & " on " & sqlstmt)
                End If

                resourcecount += 1
                ' The sync time advances after every stored payment. A run that stops partway
                ' keeps its progress.
                UpdateSyncTime(externalSyncConfig)
            Next
        Loop While pagecount < toSQLint(invoices.TotalPages)
    End Sub

End Module

' Pulls invoice payments, projects and currencies from the Fortnox API through the RsAPI
' connectors and copies them into the imported_invoice_payment, imported_project and
' imported_currency tables. Each import first calls SetConnectionCredentials, then reads the mode
' from the module-level __global__externalSyncConfig: status 2 means a full import that inserts
' every row, and any other status means an incremental run that updates matching rows and inserts
' only those with no match. Payments and projects are fetched page by page and filtered by
' last-modified time in incremental mode, while currencies come in a single unfiltered list. Each
' item is fetched again individually with Get before it is written through the shared conn2
' connection, and UpdateSyncTime is called as items are stored.
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.ExternalSync
Imports ZalsaLio.Core.Types.Sync
Imports System.Data.SqlClient
Imports Newtonsoft
Imports ZalsaLio.Core.Services.Http.Integrations
Imports ZalsaLio.Core.Services.Http
Imports Evdatix.Types
Imports Serilog
Imports RsAPI = ZalsaLio.ExternalSync.Fortnox.APILibrary

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Imports invoice payments and their write-offs, keyed by company, invoice number and row
    ''' number. A write-off is stored as an extra payment row with a shifted row number so it cannot
    ''' take the payment's own row number.
    ''' </summary>
    Private Sub InvokeFortnox3InvoicePaymentImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        ' Status 2 selects a full import: the last-modified filter and the update step are both
        ' skipped, so every payment is inserted.
        Dim importAll As Boolean = (__global__externalSyncConfig.Status = 2)

        Dim modifyFrom As Date = initSync(importAll, "imported_invoice_payment")

        Dim PMC As New RsAPI.Connectors.InvoicePaymentConnector

        ' In incremental mode only payments changed since the time initSync returns, adjusted by
        ' ModiefiedTolerance, are requested.
        If Not importAll Then PMC.LastModified = ModiefiedTolerance(modifyFrom)

        PMC.RequestXml = True
        PMC.ResponseXml = True

        Dim currentPage As Integer = 0
        Dim importCount As Integer = 0
        ' rownumCount counts write-offs across the whole run, not per payment, and so sets the row
        ' number offset for later write-offs.
        Dim rownumCount As Integer = 0

        Dim paymentList As RsAPI.Entities.InvoicePayments

        ' Pages start at 1. The loop runs until the page number reaches TotalPages, so a reply
        ' with 0 or 1 total pages still reads page 1 once. For example, TotalPages 3 reads pages
        ' 1, 2 and 3.
        Do

            currentPage += 1
            PMC.Page = currentPage

            paymentList = PMC.Find

            ' A failed page request ends the whole import, but rows written from earlier pages
            ' stay in place.
            If PMC.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3InvoicePayment: " & PMC.Error.Message)
                Return
            End If

            Dim paymentCount As Integer = paymentList.TotalResources

            For Each payment In paymentList.InvoicePaymentSubset

                Dim paymentResponse As RsAPI.Entities.InvoicePayment = PMC.Get(payment.Number)

                ' A failed Get skips only that payment. The rest continue.
                If PMC.HasError Then
                    Log.Information(String.Format("Fortnox Error on invoice payment import: {0} payment item: {1}", PMC.Error.Message, payment.Number))
                    Continue For
                End If

                ' The amount uses a dot decimal, e.g. "1250.50", so it is parsed with the
                ' invariant culture. An empty amount gives Nothing, which as
                ' a Double is 0.
                Dim amountConverted As Double = If(paymentResponse.AmountCurrency = "", Nothing, Double.Parse(paymentResponse.AmountCurrency, System.Globalization.CultureInfo.InvariantCulture))
                ' The payment number from Fortnox becomes the row number, which keeps the payment
                ' distinct from other payments on the same invoice.
                Dim rownum As Integer = paymentResponse.Number

                Dim importRownumCount As Integer = paymentResponse.WriteOffs.Count
                Dim affectedRows As Integer = 0
                Dim insertedRows As Integer = 0
                Dim insertedWriteOffRows As Integer = 0

                Dim str As String = ""

                ' The update uses company, invoice number and row number as its key. If no row
                ' matches, affectedRows stays 0 and the insert below runs.
                If importAll = False Then
                    str = "update imported_invoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_documentno = @int_documentno and int_company = @int_company and int_rownum = @int_rownum"

                    Dim rscmd As New SqlCommand(str, conn2)
                    rscmd.Parameters.AddWithValue("@dec_sum", amountConverted)
                    rscmd.Parameters.AddWithValue("@time_payment_date", paymentResponse.PaymentDate)
                    rscmd.Parameters.AddWithValue("@int_documentno", paymentResponse.InvoiceNumber)
                    rscmd.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                    rscmd.Parameters.AddWithValue("@int_rownum", rownum)

                    query = New SqlCommand(str, conn2)

                    ' ExecuteNonQuery returns the number of rows matched, so a value above 1 means
                    ' the key was not unique in the table.
                    affectedRows = rscmd.ExecuteNonQuery()

                    If affectedRows > 1 Then
                        Log.Warning("WARNING! externalSyncImportFortnox3InvoicePayment: " & "updatedRows = " & affectedRows & " on " & str)
                    End If

                End If

                ' This branch runs in every full import and in an incremental run when the update
                ' matched nothing.
                If affectedRows = 0 Then

                    str = "insert into imported_invoice_payment (int_company, dec_sum, int_documentno, time_payment_date, int_rownum) values (@int_company, @dec_sum, @int_documentno, @time_payment_date, @int_rownum)"

                    Dim rscmd As New SqlCommand(str, conn2)
                    rscmd.Parameters.AddWithValue("@dec_sum", amountConverted)
                    rscmd.Parameters.AddWithValue("@time_payment_date", paymentResponse.PaymentDate)
                    rscmd.Parameters.AddWithValue("@int_documentno", paymentResponse.InvoiceNumber)
                    rscmd.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                    rscmd.Parameters.AddWithValue("@int_rownum", rownum)

                    insertedRows = rscmd.ExecuteNonQuery()

                    If insertedRows <> 1 Then
                        Log.Warning("WARNING! externalSyncImportFortnox3InvoicePayment: insertedRows = " & insertedRows & " on " & str)
                    End If

                    ' Write-offs are inserted only together with a newly inserted payment. A
                    ' payment that was updated does not get its write-offs written again.
                    If importRownumCount > 0 Then

                        ' The offset starts at 100 plus the write-offs already stored in this run.
                        ' For example, payment 5 with two write-offs gives rows 105 and 106. If
                        ' the next payment is 7 with one write-off, it gets 7 + 102 = 109.
                        Dim increment As Integer = 100 + rownumCount

                        For Each PaymentWriteOff In paymentResponse.WriteOffs

                            Dim writeOffrownum As Integer = rownum + increment
                            ' A write-off amount is parsed the same way as the payment amount:
                            ' empty gives 0, and text that is not a number throws and stops the
                            ' import.
                            Dim writeOffamountConverted As Double = If(PaymentWriteOff.Amount = "", Nothing, Double.Parse(PaymentWriteOff.Amount, System.Globalization.CultureInfo.InvariantCulture))

                            ' The insert command from the payment is reused with the same SQL. Its
                            ' parameters are cleared and added again so that only the amount and
                            ' row number change.
                            rscmd.Parameters.Clear()
                            rscmd.Parameters.AddWithValue("@dec_sum", writeOffamountConverted)
                            rscmd.Parameters.AddWithValue("@time_payment_date", paymentResponse.PaymentDate)
                            rscmd.Parameters.AddWithValue("@int_documentno", paymentResponse.InvoiceNumber)
                            rscmd.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                            rscmd.Parameters.AddWithValue("@int_rownum", writeOffrownum)

                            insertedWriteOffRows = rscmd.ExecuteNonQuery()

                            If insertedWriteOffRows <> 1 Then
                                Log.Warning("WARNING! externalSyncImportFortnox3InvoicePayment: insertedWriteOffRows = " & insertedWriteOffRows & " on " & str)
                            End If

                            ' Both counters advance together, so write-offs within one payment get
                            ' consecutive row numbers.
                            rownumCount += 1
                            increment += 1

                        Next

                    End If

                End If

                importCount += 1
                ' The sync time is updated after every payment that is handled, whether it was
                ' updated or inserted. Payments skipped because Get failed do not update it.
                UpdateSyncTime(externalSyncConfig)

            Next

        Loop While currentPage < toSQLint(paymentList.TotalPages)

    End Sub

    ''' <summary>
    ''' Imports projects keyed by project code and company, using the same paging and the same
    ''' update-or-insert flow as the payment import. Projects have no child rows.
    ''' </summary>
    Private Sub InvokeFortnox3ProjectsImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        Dim importAll As Boolean = (__global__externalSyncConfig.Status = 2)
        Dim modifyFrom As Date = initSync(importAll, "imported_project")

        Dim PMC As New RsAPI.Connectors.ProjectConnector

        ' In a full import no last-modified filter is set, so every project is listed.
        If Not importAll Then
            PMC.LastModified = ModiefiedTolerance(modifyFrom)
        End If

        PMC.RequestXml = True
        PMC.ResponseXml = True

        Dim currentPage As Integer = 0
        Dim importCount As Integer = 0

        Dim projects As RsAPI.Entities.Projects

        Do
            currentPage += 1
            PMC.Page = currentPage

            projects = PMC.Find

            ' A failed page request stops the import. A failed Get below skips only that one
            ' project.
            If PMC.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Projects: " & PMC.Error.Message)
                Return
            End If

            Dim projectsCount As Integer = projects.TotalResources

            For Each project In projects.ProjectSubset

                Dim projectresponse As RsAPI.Entities.Project = PMC.Get(project.ProjectNumber)

                ' A failed Get skips only that project. The rest continue.
                If PMC.HasError Then
                    Log.Information(String.Format("Fortnox Error on project import: {0} project item: {1}", PMC.Error.Message, project.ProjectNumber))
                    Continue For
                End If

                Dim affectedRows As Integer = 0

                Dim projectstat As Integer = 0
                ' Only the NotActive status marks a project closed (1). Every other status stores
                ' 0.
                If projectresponse.Status = RsAPI.Connectors.ProjectConnector.Status.NotActive Then projectstat = 1

                Dim str As String = ""

                ' The update is keyed on the truncated project number, the same value the insert
                ' stores in str_code_of_project, so that the update can find rows the insert
                ' wrote.
                If importAll = False Then

                    str = "update imported_project set " &
                          "str_name = @str_name, " &
                          "str_date_of_beginning = @str_date_of_beginning, " &
                          "str_date_of_end = @str_date_of_end, " &
                          "str_responsible_of_project = @str_responsible_of_project, " &
                          "str_note1 = @str_note1, " &
                          "int_closed = @int_closed " &
                          "where str_code_of_project = @str_code_of_project " &
                          "and int_company = @int_company"

                    query = New SqlCommand(str, conn2)
                    ' Values are cut with Left to fit the columns: dates and project leader to 20
                    ' characters, comments to 60. Name and code use FortnoxProjectLeaderMaxLength.
                    query.Parameters.AddWithValue("@str_name", Left(projectresponse.Description, FortnoxProjectLeaderMaxLength))
                    query.Parameters.AddWithValue("@str_date_of_beginning", Left(projectresponse.StartDate, 20))
                    query.Parameters.AddWithValue("@str_date_of_end", Left(projectresponse.EndDate, 20))
                    query.Parameters.AddWithValue("@str_responsible_of_project", Left(projectresponse.ProjectLeader, 20))
                    query.Parameters.AddWithValue("@str_note1", Left(projectresponse.Comments, 60))
                    query.Parameters.AddWithValue("@int_closed", projectstat)
                    query.Parameters.AddWithValue("@str_code_of_project", Left(projectresponse.ProjectNumber, FortnoxProjectLeaderMaxLength))
                    query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

                    affectedRows = query.ExecuteNonQuery()

                End If

                ' The insert runs when the update matched no row or was skipped because this is a
                ' full import.
                If affectedRows = 0 Then

                    str = "INSERT INTO imported_project (" &
                     "str_code_of_project, " &
                     "str_name, " &
                     "str_date_of_beginning, " &
                     "str_date_of_end, " &
                     "str_responsible_of_project, " &
                     "str_note1, " &
                     "int_closed, " &
                     "int_company " &
                     ") values (" &
                     "@str_code_of_project, " &
                     "@str_name, " &
                     "@str_date_of_beginning, " &
                     "@str_date_of_end, " &
                     "@str_responsible_of_project, " &
                     "@str_note1, " &
                     "@int_closed, " &
                     "@int_company)"

                    query = New SqlCommand(str, conn2)
                    query.Parameters.AddWithValue("@str_code_of_project", Left(projectresponse.ProjectNumber, FortnoxProjectLeaderMaxLength))
                    query.Parameters.AddWithValue("@str_name", Left(projectresponse.Description, FortnoxProjectLeaderMaxLength))
                    query.Parameters.AddWithValue("@str_date_of_beginning", Left(projectresponse.StartDate, 20))
                    query.Parameters.AddWithValue("@str_date_of_end", Left(projectresponse.EndDate, 20))
                    query.Parameters.AddWithValue("@str_responsible_of_project", Left(projectresponse.ProjectLeader, 20))
                    query.Parameters.AddWithValue("@str_note1", Left(projectresponse.Comments, 60))
                    query.Parameters.AddWithValue("@int_closed", projectstat)
                    query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

                    affectedRows = query.ExecuteNonQuery()

                End If

                ' A count above 1 can only come from the update, which means several rows share
                ' the same project code and company. It is logged at information level, not as a
                ' warning.
                If affectedRows > 1 Then
                    Log.Information("WARNING! externalSyncImportFortnox3Projects: " & "updatedRows = " & affectedRows & " on " & str)
                End If

                importCount += 1

                ' The sync time is updated after each project that is written, whether it was
                ' updated or inserted.
                UpdateSyncTime(externalSyncConfig)

            Next

        Loop While currentPage < toSQLint(projects.TotalPages)

    End Sub


    ''' <summary>
    ''' Imports currency codes for the company. Unlike the other imports, this one fetches a single
    ''' unpaged list with no last-modified filter, so every call goes through all currencies.
    ''' </summary>
    Private Sub InvokeFortnox3CurrenciesImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        Dim importAll As Boolean = (__global__externalSyncConfig.Status = 2)
        Dim modifyFrom As Date = initSync(importAll, "imported_currency")

        Dim PMC As New RsAPI.Connectors.CurrencyConnector

        PMC.RequestXml = True
        PMC.ResponseXml = True

        ' Find is called once with no page set, so only the currencies in that one reply are
        ' processed.
        Dim currencies As RsAPI.Entities.Currencies = PMC.Find

        ' A failed list request ends the import before anything is written.
        If PMC.HasError Then
            Log.Error("ERROR externalSyncImportFortnox3Currencies: " & PMC.Error.Message)
            Return
        End If

        For Each currency In currencies.CurrencySubset

            Dim currencyresponse As RsAPI.Entities.Currency = PMC.Get(currency.Code)

            If PMC.HasError Then
                Log.Information(String.Format("Fortnox Error on currency import: {0} currency item: {1}", PMC.Error.Message, currency.Code.ToString))
                Continue For
            End If

            Dim affectedRows As Integer = 0

            Dim str As String = ""

            If importAll = False Then

                ' The update writes the truncated code over the full one. Its row count shows
                ' whether the currency already exists, and the insert below runs only if it does
                ' not.
                str = "update imported_currency set " &
                      "str_code = @str_code " &
                      "where str_code = @code " &
                      "and int_company = @int_company"

                query = New SqlCommand(str, conn2)
                query.Parameters.AddWithValue("@str_code", Left(currencyresponse.Code, 4))
                ' Appending an empty string turns a Nothing code into an empty string, so the
                ' parameter always has a string value.
                query.Parameters.AddWithValue("@code", currencyresponse.Code & "")
                query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

                affectedRows = query.ExecuteNonQuery()

            End If

            ' The insert runs in a full import or when no row matched. A full import therefore
            ' adds a new row for every currency on every run.
            If affectedRows = 0 Then

                str = "INSERT INTO imported_currency (" &
                "str_code, " &
                "int_company " &
                ") values (" &
                "@str_code, " &
                "@int_company)"

                query = New SqlCommand(str, conn2)
                ' Codes are cut to 4 characters before they are stored.
                query.Parameters.AddWithValue("@str_code", Left(currencyresponse.Code, 4))
                query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

                affectedRows = query.ExecuteNonQuery()

            End If

            If affectedRows > 1 Then
                Log.Information("WARNING! externalSyncImportFortnox3Currencies: " & "updatedRows = " & affectedRows & " on " & str)
            End If

            ' Unlike payments and projects, the sync time is updated only when a row was actually
            ' changed or inserted.
            If affectedRows > 0 Then UpdateSyncTime(externalSyncConfig)

        Next

    End Sub

End Module

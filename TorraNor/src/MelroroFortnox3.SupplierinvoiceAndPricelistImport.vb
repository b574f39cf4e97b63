' Pulls supplier invoices and price lists from Fortnox through the library's connectors and writes
' them into the imported_supplierinvoice and imported_pricelist tables over conn2. Both subs run
' the same steps in order: set the connection credentials, read the resync flag from the global
' sync config, call initSync for the target table, page through Find results, fetch each item's
' detail with Get, update or insert, then call RekylSyncHandler.UpdateSyncTime. A supplier invoice
' becomes one table row per project key. Each sum is built from the invoice rows, plus accrual
' amounts that are fetched separately for invoices that touch an accrual account.
Imports Serilog

Partial Module MelroroFortnox3
    ''' <summary>
    ''' Writes one imported_supplierinvoice row per project for each invoice that is not cancelled.
    ''' The resync flag and the company that is written come from
    ''' RekylCommon.__global__externalSyncConfig, while the credentials, the accrual setting and the
    ''' sync time come from the parameter. Both must describe the same sync, or rows land under a
    ''' different company than the settings used.
    ''' </summary>
    Private Sub InvokeFortnox3SupplierinvoiceImport(ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)

        Dim localTime As Date
        ' Status 2 is a resync. A resync reads every invoice regardless of modification
        ' time and never updates, so each project sum is inserted.
        Dim resync As Boolean = RekylCommon.__global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        ' initSync receives the table name and the resync flag. The Date it returns is used only
        ' as the LastModified filter below.
        localTime = initSync(resync, "imported_supplierinvoice")

        Dim fortnoxSupplierInvoiceConnector As New ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors.SupplierInvoiceConnector()
        If Not resync Then
            ' Only normal runs filter by modification time. A resync leaves LastModified unset.
            fortnoxSupplierInvoiceConnector.LastModified = ModiefiedTolerance(localTime) 'Only changes made after this time
        End If
        fortnoxSupplierInvoiceConnector.RequestXml = True
        fortnoxSupplierInvoiceConnector.ResponseXml = True

        'Get settings for accrueal account - that is skall ratas ut according to fremtida intäkter/kostnader
        Dim rekylAccrualSetting As String
        ' The accrual setting is matched against each row's account with String.Contains, which is
        ' a substring test on the setting text rather than a list lookup. An empty setting
        ' disables accrual handling entirely.
        rekylAccrualSetting = GetRekylCompanySettingsForAccrualAccounting(externalSyncConfig.Company)

        ' The returned settings decide three things per invoice: whether its currency converts
        ' (Converts), whether foreign accounting is enabled (Enabled), and whether the currency is
        ' foreign (IsForeign).
        Dim localCurrencySettings = RekylCommon.getSupplierinvoiceLocalCurrencySettings(RekylCommon.dsn, "Fortnox supplier invoice import")

        Dim page As Integer = 0 'Number of pages found
        Dim handledItems As Integer = 0 'Number of handled items
        Dim results As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.SupplierInvoices
        Dim resultsDetail As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.SupplierInvoice
        Do
            ' page starts at 0 and is raised before each request, so the first Find asks for page
            ' 1.
            page += 1
            fortnoxSupplierInvoiceConnector.Page = page 'Pagination
            results = fortnoxSupplierInvoiceConnector.Find()
            ' Exit Sub here also skips UpdateSyncTime, so the stored sync time stays where it was
            ' after a failed page.
            If fortnoxSupplierInvoiceConnector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Supplierinvoice: " & fortnoxSupplierInvoiceConnector.Error.Message)
                Exit Sub
            End If
            Dim TotalNumberOfRecords As Integer = results.TotalResources

            For Each resultSubset In results.SupplierInvoiceSubset
                'GET single supplier invoice details
                resultsDetail = fortnoxSupplierInvoiceConnector.Get(resultSubset.GivenNumber)
                If fortnoxSupplierInvoiceConnector.HasError Then
                    Log.Information(String.Format("Fortnox Error on supplierinvoice import: {0}", fortnoxSupplierInvoiceConnector.Error.Message))
                    ' A failed detail fetch skips only this invoice. It is not counted.
                    GoTo nextSupplierinvoiceItem
                End If

                ' The dot is swapped for a comma before the implicit String-to-Double conversion,
                ' which uses the current culture. For example, "1250.50" becomes "1250,50" and
                ' reads as 1250.5 only where a comma is the decimal separator.
                Dim documentAmount As Double = Replace(resultsDetail.Total, ".", ",")
                Dim documentVAT As Double = Replace(resultsDetail.VAT, ".", ",")
                ' invoiceCurrencyAmount is the same value as documentAmount, so dec_total and
                ' dec_invoice_total receive equal numbers.
                Dim invoiceCurrencyAmount As Double = documentAmount

                Dim updatedRows As Integer = 0 'Number of updated rows
                ' Only invoices whose Cancelled value converts to 0 produce rows. Cancelled
                ' invoices still count as handled, but their existing rows are left untouched.
                Select Case CInt(toSQLint(resultsDetail.Cancelled))
                    Case 0
                        'Is the invoice converted to Rekyl's local currency on this particular project?
                        Dim localCurrencyRate As Decimal? = Nothing
                        ' localCurrencyRate stays Nothing when the currency does not convert, or
                        ' when LocalCurrencyRate returns no value. FortnoxProjectSum then gets
                        ' Nothing as its rate.
                        If localCurrencySettings.Converts(resultsDetail.Currency) Then
                            localCurrencyRate = ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.SupplierInvoiceLocalCurrency.LocalCurrencyRate(resultsDetail)
                        End If

                        'The fromtocurr of the local currency setting for a project covers the foreign currency of the invoice
                        'The export will be carried out with the multiple/division account only if accounting in foreign currency are not allowed.
                        Dim exportException As Boolean = Not localCurrencySettings.Enabled AndAlso localCurrencySettings.IsForeign(resultsDetail.Currency)

                        ' sumPerProject maps each project key to every amount counted for it.
                        ' accrualsPerProject only collects amounts taken from a row's Total when
                        ' FortnoxRowAmount returns no value. Amounts from
                        ' GetSupplierInvoiceAccrual go into sumPerProject alone.
                        Dim sumPerProject As New Dictionary(Of String, Decimal)
                        Dim accrualsPerProject As New Dictionary(Of String, Decimal)

                        Dim hasAccrueals As Boolean = False
                        Dim incompletelyConvertedAmount As Boolean = False
                        For Each resultDetailRow As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.SupplierInvoiceRow In resultsDetail.SupplierInvoiceRows
                            ' A row on an accrual account adds nothing of its own. It only
                            ' triggers the fetch of the invoice's accrual amounts per project.
                            If Not String.IsNullOrEmpty(rekylAccrualSetting) AndAlso rekylAccrualSetting.Contains(resultDetailRow.Account) Then
                                'If Account equals accrual account - get all Project sums for this document
                                If Not hasAccrueals Then
                                    hasAccrueals = True
                                    Dim accrualAmounts As Dictionary(Of String, Decimal) = GetSupplierInvoiceAccrual(resultSubset.GivenNumber)
                                    If accrualAmounts.Count = 0 Then
                                        Log.Warning("Fortnox supplier invoice import: no accrual amounts for supplier invoice {GivenNumber}. The cost of the row on the accrual account {Account} is not in the project sums.",
                                                    resultSubset.GivenNumber, resultDetailRow.Account)
                                    End If
                                    ' Accrual amounts are added into existing project sums, so a
                                    ' project that has both normal rows and accruals gets a single
                                    ' combined total.
                                    For Each item In accrualAmounts
                                        If Not sumPerProject.ContainsKey(item.Key) Then
                                            sumPerProject.Add(item.Key, item.Value)
                                        Else
                                            sumPerProject(item.Key) += item.Value
                                        End If
                                    Next
                                End If
                            Else
                                ' A row with an empty project is skipped, and so is one with a
                                ' project of Nothing, since VB string comparison treats Nothing as
                                ' "". Rows whose Code IsFortnoxNonCostRow accepts are skipped too.
                                If Not resultDetailRow.Project = "" AndAlso
                                   Not ZalsaLio.Core.Types.__SupplierInvoice.ImportedSupplierInvoiceLocalCurrency.IsFortnoxNonCostRow(resultDetailRow.Code) Then
                                    Dim project As String = resultDetailRow.Project
                                    Dim rowLimit = ZalsaLio.Core.Types.__SupplierInvoice.ImportedSupplierInvoiceLocalCurrency.FortnoxRowAmount(
                                        resultDetailRow.Debit, resultDetailRow.Credit, resultDetailRow.DebitCurrency, resultDetailRow.CreditCurrency, exportException)
                                    Dim amount As Decimal
                                    ' A value from FortnoxRowAmount comes from Debit/Credit or
                                    ' their currency fields. Without one, the row Total is used
                                    ' and is also recorded in accrualsPerProject.
                                    If rowLimit.HasValue Then
                                        amount = rowLimit.Value
                                    Else
                                        amount = Replace(resultDetailRow.Total, ".", ",")
                                        If Not accrualsPerProject.ContainsKey(project) Then
                                            accrualsPerProject.Add(project, amount)
                                        Else
                                            accrualsPerProject(project) += amount
                                        End If
                                        ' This flag is raised when a non-zero Total-based amount
                                        ' in a converting currency has no rate. The amount then
                                        ' remains in the invoice currency, and a warning is logged
                                        ' once per invoice.
                                        If amount <> 0 AndAlso
                                           Not localCurrencyRate.HasValue AndAlso
                                           localCurrencySettings.Converts(resultsDetail.Currency) Then
                                            incompletelyConvertedAmount = True
                                        End If
                                    End If
                                    If Not sumPerProject.ContainsKey(project) Then
                                        sumPerProject.Add(project, amount)
                                    Else
                                        sumPerProject(project) += amount
                                    End If
                                End If
                            End If
                        Next

                        If incompletelyConvertedAmount Then
                            Log.Warning("Fortnox supplier invoice import: no rate for supplier invoice {GivenNumber} (Currency: {Currency}, CurrencyRate: {CurrencyRate}, CurrencyUnit: {CurrencyUnit}). The rows without Debit and Credit are written with their Total in the invoice currency.",
                                        resultsDetail.GivenNumber, resultsDetail.Currency, resultsDetail.CurrencyRate, resultsDetail.CurrencyUnit)
                        End If

#Region "Insert in database if supplier invoice has not been imported before"
                        ' Each project key becomes one table row, keyed by document number,
                        ' company and the three segments that getProjectSegments returns for
                        ' indices 0, 1 and 2.
                        For Each item As KeyValuePair(Of String, Decimal) In sumPerProject
                            updatedRows = 0

                            'Check temp table if supplier invoice already is imported. Failsafe 
                            'to avoid unique index error in i_supplierinvoice_import
                            'If it is - update it
                            Dim project0 = RekylCommon.getProjectSegments(item.Key, 0)
                            Dim project1 = RekylCommon.getProjectSegments(item.Key, 1)
                            Dim project2 = RekylCommon.getProjectSegments(item.Key, 2)

                            Dim accrual As Decimal = 0
                            ' TryGetValue leaves accrual at 0 when the project has no Total-based
                            ' amount.
                            accrualsPerProject.TryGetValue(item.Key, accrual)
                            ' The project sum is split into its Total-based part and the
                            ' remainder. For example, P1 with a Debit-based 100 and a Total of
                            ' "50.00" gives a sum of 150 and an accrual of 50, so
                            ' FortnoxProjectSum(50, 100, rate) is called.
                            Dim amount = ZalsaLio.Core.Types.__SupplierInvoice.ImportedSupplierInvoiceLocalCurrency.FortnoxProjectSum(accrual, item.Value - accrual, localCurrencyRate)
                            ' A normal run updates first. This update does not touch str_project,
                            ' which is set only on insert.
                            If Not resync Then
                                query = New SqlClient.SqlCommand("update imported_supplierinvoice set time_supplierinvoicedate = @invoicedate, " &
                                                           "str_suppliername = @suppliername, " &
                                                           "str_supplierinvoicetype = @invoicetype, " &
                                                           "dec_sum = @sum, " &
                                                           "dec_total = @total, " &
                                                           "str_supplierinvoiceno = @invoiceno, " &
                                                           "dec_invoice_total = @invoicetotal " &
                                                           "where int_documentno = @documentno " &
                                                           "and int_company = @company " &
                                                           "and int_project0 = @project0 " &
                                                           "and int_project1 = @project1 " &
                                                           "and int_project2 = @project2 ",
                                                           conn2)
                                ' Left returns the whole string when it is shorter than the limit.
                                ' FortnoxProjectLeaderMaxLength also caps the supplier name and
                                ' the invoice number.
                                query.Parameters.AddWithValue("@invoicedate", Left(resultsDetail.InvoiceDate, 20))
                                query.Parameters.AddWithValue("@suppliername", Left(resultsDetail.SupplierName, FortnoxProjectLeaderMaxLength))
                                ' The type is "K" when Credit is True and "F" otherwise.
                                query.Parameters.AddWithValue("@invoicetype", Left(CStr(IIf(resultsDetail.Credit = True, "K", "F")), 10))
                                query.Parameters.AddWithValue("@sum", toSQLdec(amount))
                                query.Parameters.AddWithValue("@total", toSQLdec(documentAmount))
                                query.Parameters.AddWithValue("@invoiceno", Left(resultsDetail.InvoiceNumber, FortnoxProjectLeaderMaxLength))
                                query.Parameters.AddWithValue("@invoicetotal", toSQLdec(invoiceCurrencyAmount))
                                query.Parameters.AddWithValue("@documentno", toSQLint(resultsDetail.GivenNumber))
                                ' The company comes from the global config, not from the
                                ' externalSyncConfig parameter.
                                query.Parameters.AddWithValue("@company", toSQLint(RekylCommon.__global__externalSyncConfig.Company))
                                query.Parameters.AddWithValue("@project0", project0)
                                query.Parameters.AddWithValue("@project1", project1)
                                query.Parameters.AddWithValue("@project2", project2)
                                updatedRows = query.ExecuteNonQuery
                            End If

                            ' Reached on every resync, and in a normal run whenever the update
                            ' matched no row.
                            If updatedRows = 0 Then
                                'If updatedRows = 0 then we assume it´s a new post that needs to be inserted into table
                                query = New SqlClient.SqlCommand("INSERT INTO imported_supplierinvoice (int_documentno, time_supplierinvoicedate, str_suppliername, " &
                                                                  "str_supplierinvoicetype, dec_sum, dec_total, dec_invoice_total, str_supplierinvoiceno, int_company, " &
                                                                  "int_project0, int_project1, int_project2, str_project) " &
                                                                  "values (@documentno, @invoicedate, @suppliername, @invoicetype, @sum, @total, @invoicetotal, " &
                                                                  "@invoiceno, @company, @project0, @project1, @project2, @project)",
                                                                  conn2)
                                query.Parameters.AddWithValue("@documentno", toSQLint(resultsDetail.GivenNumber))
                                query.Parameters.AddWithValue("@invoicedate", Left(resultsDetail.InvoiceDate, 20))
                                query.Parameters.AddWithValue("@suppliername", Left(resultsDetail.SupplierName, FortnoxProjectLeaderMaxLength))
                                query.Parameters.AddWithValue("@invoicetype", Left(CStr(IIf(resultsDetail.Credit = True, "K", "F")), 10))
                                query.Parameters.AddWithValue("@sum", toSQLdec(amount))
                                query.Parameters.AddWithValue("@total", toSQLdec(documentAmount))
                                query.Parameters.AddWithValue("@invoicetotal", toSQLdec(invoiceCurrencyAmount))
                                query.Parameters.AddWithValue("@invoiceno", Left(resultsDetail.InvoiceNumber, FortnoxProjectLeaderMaxLength))
                                query.Parameters.AddWithValue("@company", toSQLint(RekylCommon.__global__externalSyncConfig.Company))
                                query.Parameters.AddWithValue("@project0", project0)
                                query.Parameters.AddWithValue("@project1", project1)
                                query.Parameters.AddWithValue("@project2", project2)
                                query.Parameters.AddWithValue("@project", item.Key)
                                updatedRows = query.ExecuteNonQuery
                            End If
                            ' More than one affected row means the update matched several existing
                            ' rows. This is logged at Information level and does not stop the
                            ' import.
                            If updatedRows > 1 Then
                                Log.Information("WARNING! externalSyncImportFortnox3Supplierinvoice: updatedRows = " & updatedRows & " on " & query.CommandText)
                            End If
#End Region
                        Next
                    Case Else
                End Select
                handledItems += 1
nextSupplierinvoiceItem:
            Next
        Loop While page < toSQLint(results.TotalPages)
        ' Only reached when every page loaded. Failed detail fetches do not prevent it, so it
        ' still runs after invoices were skipped.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)
    End Sub
    ''' <summary>
    ''' Writes one imported_pricelist row per price list, keyed by code and company. In a normal run
    ''' only the name is updated.
    ''' </summary>
    Private Sub InvokeFortnox3PriceListImport(ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        Dim localTime As Date
        ' Status 2 is a resync. A resync reads every price list and only inserts.
        Dim resync As Boolean = RekylCommon.__global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        ' As in the invoice import, localTime only feeds the LastModified filter.
        localTime = initSync(resync, "imported_pricelist")

        Dim fortnoxPriceListConnector As New ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors.PriceListConnector()
        If Not resync Then
            ' Only a normal run restricts the price lists by modification time.
            fortnoxPriceListConnector.LastModified = ModiefiedTolerance(localTime) 'Only changes made after this time
        End If
        fortnoxPriceListConnector.RequestXml = True
        fortnoxPriceListConnector.ResponseXml = True

        Dim page As Integer = 0 'Number of pages found
        Dim handledItems As Integer = 0 'Number of handled items
        Dim results As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.PriceLists
        Do
            page += 1
            fortnoxPriceListConnector.Page = page 'Pagination
            results = fortnoxPriceListConnector.Find()
            If fortnoxPriceListConnector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Pricelist: " & fortnoxPriceListConnector.Error.Message)
                ' As in the supplier invoice import, a page error ends the whole import. Price
                ' lists already written stay written.
                Exit Sub
            End If
            Dim TotalNumberOfRecords As Integer = results.TotalResources

            For Each resultSubset In results.PriceListSubset
                ' Price lists are fetched by Code, which also serves as the key str_no in the
                ' table.
                Dim resultsDetail As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.PriceList = fortnoxPriceListConnector.Get(resultSubset.Code)
                If fortnoxPriceListConnector.HasError Then
                    Log.Information(String.Format("Fortnox Error on price list import: {0}", fortnoxPriceListConnector.Error.Message))
                    ' A failed detail fetch skips only this price list.
                    GoTo nextPriceListItem
                End If

                Dim updatedRows As Integer = 0 'Number of updated rows

                'Check temp table if pricelist already is imported. Failsafe 
                'to avoid unique index error in i_pricelist_import
                'If it is - update it
                Dim sql As String = ""
                If Not resync Then
                    ' Only str_name is rewritten. The code and the company serve as the match key.
                    sql = "update imported_pricelist set str_name = @name where str_no = @no and int_company = @company"
                    Dim updateCommand As New SqlClient.SqlCommand(sql, conn2)
                    ' The description and the code are both cut to FortnoxProjectLeaderMaxLength
                    ' before they are compared or stored.
                    updateCommand.Parameters.AddWithValue("@name", Left(resultsDetail.Description, FortnoxProjectLeaderMaxLength))
                    updateCommand.Parameters.AddWithValue("@no", Left(resultsDetail.Code, FortnoxProjectLeaderMaxLength))
                    updateCommand.Parameters.AddWithValue("@company", RekylCommon.__global__externalSyncConfig.Company)
                    updatedRows = updateCommand.ExecuteNonQuery
                End If


                ' Reached on every resync, because no update was attempted.
                If updatedRows = 0 Then
                    'If updatedRows = 0 then we assume it´s a new post that needs to be inserted into table
                    sql = "INSERT INTO imported_pricelist (str_no, str_name, int_company) " &
                          "values (@no, @name, @company)"
                    Dim insertCommand As New SqlClient.SqlCommand(sql, conn2)
                    insertCommand.Parameters.AddWithValue("@no", Left(resultsDetail.Code, FortnoxProjectLeaderMaxLength))
                    insertCommand.Parameters.AddWithValue("@name", Left(resultsDetail.Description, FortnoxProjectLeaderMaxLength))
                    insertCommand.Parameters.AddWithValue("@company", toSQLint(RekylCommon.__global__externalSyncConfig.Company))
                    updatedRows = insertCommand.ExecuteNonQuery
                End If
                ' A count above one means several existing rows matched this code and company.
                If updatedRows > 1 Then
                    Log.Information("WARNING! externalSyncImportFortnox3Pricelist: updatedRows = " & updatedRows & " on " & sql)
                End If

                ' Skipped price lists jump past this increment to the label below.
                handledItems += 1

nextPriceListItem:
            Next
        Loop While (page < toSQLint(results.TotalPages))
        ' Reached only when no page request failed, even if some price lists were skipped.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)

    End Sub
End Module

' Imports supplier invoices and price lists from Fortnox into the local tables
' imported_supplierinvoice and imported_pricelist, scoped to the sync config's company. Both
' methods follow the same path. They set the connection credentials, choose a full or an
' incremental import from the config status, page through the connector's Find results and fetch
' each item in detail with Get. Each item is written with an update, and an insert follows when
' the update touched no row. Supplier invoices are split into one table row per project, summing
' row amounts and accrual amounts per project key. Both methods share module state
' (__global__externalSyncConfig, conn2, dsn, the module-level query command) and advance the
' stored sync time as items are written.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.ServiceModel

Imports ZalsaLio.Extensibility
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports Serilog
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort
Imports ZalsaLio.ExternalSync.Spcs
Imports ZalsaLio.ExternalSync.Spcs.Entities
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export
Imports System.Net.Configuration
Imports ZalsaLio.Services.Models
Imports ZalsaLio.ExternalSync.Also

Partial Module MelroroFortnox3

    ' Supplierinvoice
    Private Sub InvokeFortnox3SupplierinvoiceImport(ByVal externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig)
        ' Runs before any connector is created, so the Find and Get calls below go out with this
        ' config's credentials.
        SetConnectionCredentials(externalSyncConfig)
        ' Status 2 makes this a full import: no LastModified filter is set, and the update step is
        ' skipped, so every project row goes straight to the insert.
        Dim isCreated As Boolean = __global__externalSyncConfig.Status = 2
        ' lastSync is only used when isCreated is false, to limit the listing to recently changed
        ' invoices.
        Dim lastSync As DateTime = initSync(isCreated, "imported_supplierinvoice")
        Dim connector As New SupplierInvoiceConnector

        If Not isCreated Then
            ' An incremental run lists only invoices changed since the tolerance-adjusted last
            ' sync time.
            connector.LastModified = ModiefiedTolerance(lastSync)
        End If

        ' Requests and responses are XML, which is why the amounts below are parsed with the
        ' invariant culture.
        connector.RequestXml = True
        connector.ResponseXml = True

        ' This string is only tested with Contains against each row's account; when it is Nothing
        ' or empty, no row is treated as an accrual row.
        Dim melroroAccrualAccounts As String = GetMelroroCompanySettingsForAccrualAccounting(externalSyncConfig.Company)
        Dim supplierInvoiceLocalCurrencySettings As Core.Types.__SupplierInvoice.SupplierInvoiceLocalCurrencySettings =
            getSupplierinvoiceLocalCurrencySettings(dsn, "Fortnox supplier invoice import")
        ' Pages are 1-based; the loop runs at least once and stops when page reaches TotalPages,
        ' so a TotalPages of 0 or 1 gives a single pass.
        Dim page = 0
        Dim updatedRows As Integer = 0
        Dim supplierinvoiceinfo As SupplierInvoices
        Dim invoiceGetFailed As Boolean = False
        Do
            page = page + 1
            connector.Page = page
            supplierinvoiceinfo = connector.Find
            ' A listing error ends the whole import at once. Invoices written from earlier pages
            ' stay written, and the sync time they advanced stays advanced.
            If connector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Supplierinvoice: " & connector.Error.Message)
                Exit Sub
            End If
            Dim numberOfSupplierInvoices As Integer = supplierinvoiceinfo.TotalResources

            For Each invoiceSubset As SupplierInvoiceSubset In supplierinvoiceinfo.SupplierInvoiceSubset
                Dim supplierinvoicedetails As SupplierInvoice = connector.Get(invoiceSubset.GivenNumber)
                ' A failed Get skips only this invoice, so nothing is written for it.
                If connector.HasError Then
                    Log.Information(String.Format("Fortnox Error on supplierinvoice import: {0}", connector.Error.Message))
                    ' Once set, this flag stays true for the rest of the run, so the stored sync
                    ' time stops moving and the next incremental run lists this invoice again.
                    invoiceGetFailed = True
                Else
                    ' The parse reads the point as the decimal separator, whatever the current
                    ' culture.
                    Dim _supplierinvoicetotal As Double = Convert.ToDouble(supplierinvoicedetails.Total, System.Globalization.CultureInfo.InvariantCulture) ' xml delivers . for some reason
                    Dim _supplierinvoicevat As Double = Convert.ToDouble(supplierinvoicedetails.VAT, System.Globalization.CultureInfo.InvariantCulture)
                    ' Holds the same value as the invoice total; both values are written, to
                    ' dec_total and dec_invoice_total.
                    Dim _supplierinvoicetotalsek As Double = _supplierinvoicetotal

                    Dim _rowsAffected As Integer = 0
                    ' Only Cancelled = 0 writes rows. Any other value writes nothing and leaves
                    ' existing rows for the invoice as they were, yet it still counts as processed
                    ' and still advances the sync time.
                    Select Case CInt(toSQLint(supplierinvoicedetails.Cancelled))

                        Case 0 ' active supplierinvoice
                            Dim localRate As Decimal? = Nothing
                            ' localRate stays Nothing unless the local-currency settings convert
                            ' this invoice's currency.
                            If supplierInvoiceLocalCurrencySettings.Converts(supplierinvoicedetails.Currency) Then
                                localRate = SupplierInvoiceLocalCurrency.LocalCurrencyRate(supplierinvoicedetails)
                            End If
                            ' True only when local-currency conversion is disabled and the
                            ' currency is foreign; FortnoxRowAmount then uses the currency amounts
                            ' of the row.
                            Dim isImportingTransactionCurrency As Boolean =
                                (Not supplierInvoiceLocalCurrencySettings.Enabled AndAlso
                                 supplierInvoiceLocalCurrencySettings.IsForeign(supplierinvoicedetails.Currency))
                            ' Keyed by project id, the first dictionary holds the full sum per
                            ' project from both accrual amounts and project rows. projectList
                            ' holds only the part that came from rows without Debit and Credit.
                            Dim accrualAmountsFortnoxIdDictionary As New Dictionary(Of String, Decimal)
                            Dim projectList As New Dictionary(Of String, Decimal)
                            Dim saveAccrualAmounts As Boolean = False
                            Dim warnNoRateRowToTransact As Boolean = False
                            For Each invoiceRow As SupplierInvoiceRow In supplierinvoicedetails.SupplierInvoiceRows
                                ' An accrual-account row adds nothing of its own amount; instead,
                                ' the invoice's accrual amounts are fetched and merged per key.
                                If Not String.IsNullOrEmpty(melroroAccrualAccounts) AndAlso melroroAccrualAccounts.Contains(invoiceRow.Account) Then
                                    ' The accrual fetch covers the whole invoice, so a second
                                    ' accrual row would add the same amounts twice.
                                    If Not saveAccrualAmounts Then ' add only once!
                                        saveAccrualAmounts = True
                                        Dim accrualAmounts As Dictionary(Of String, Decimal) = GetSupplierInvoiceAccrual(invoiceSubset.GivenNumber)
                                        ' With no accrual amounts, the cost on the accrual account
                                        ' is simply missing from every project sum; only a warning
                                        ' is logged.
                                        If accrualAmounts.Count = 0 Then
                                            Log.Warning(
                                                "Fortnox supplier invoice import: no accrual amounts for supplier invoice {GivenNumber}. The cost of the row on the accrual account {Account} is not in the project sums.",
                                                invoiceSubset.GivenNumber,
                                                invoiceRow.Account)
                                        End If
                                        For Each accrualAmount As KeyValuePair(Of String, Decimal) In accrualAmounts
                                            ' Keys already present are summed rather than
                                            ' replaced, so an accrual key that is also a project
                                            ' key collects both amounts.
                                            If Not accrualAmountsFortnoxIdDictionary.ContainsKey(accrualAmount.Key) Then
                                                accrualAmountsFortnoxIdDictionary.Add(accrualAmount.Key, accrualAmount.Value)
                                            Else
                                                accrualAmountsFortnoxIdDictionary(accrualAmount.Key) += accrualAmount.Value
                                            End If
                                        Next
                                    End If
                                Else
                                    ' Rows without a project, and rows whose code marks them as
                                    ' non-cost, add nothing.
                                    If invoiceRow.Project <> "" AndAlso
                                       Not Core.Types.__SupplierInvoice.ImportedSupplierInvoiceLocalCurrency.IsFortnoxNonCostRow(invoiceRow.Code) Then
                                        ' Only write costs with project to import.
                                        Dim projectId As String = invoiceRow.Project
                                        Dim rowAmount As Decimal? =
                                            Core.Types.__SupplierInvoice.ImportedSupplierInvoiceLocalCurrency.FortnoxRowAmount(
                                                invoiceRow.Debit, invoiceRow.Credit,
                                                invoiceRow.DebitCurrency, invoiceRow.CreditCurrency,
                                                isImportingTransactionCurrency)
                                        Dim rowTotal As Decimal
                                        If rowAmount IsNot Nothing Then
                                            rowTotal = rowAmount.GetValueOrDefault
                                        Else
                                            ' No Debit and Credit to use.
                                            rowTotal = Convert.ToDecimal(invoiceRow.Total, System.Globalization.CultureInfo.InvariantCulture)
                                            ' Recording these totals separately lets
                                            ' FortnoxProjectSum handle the part that has no
                                            ' converted Debit or Credit amount on its own.
                                            If Not projectList.ContainsKey(projectId) Then
                                                projectList.Add(projectId, rowTotal)
                                            Else
                                                projectList(projectId) += rowTotal
                                            End If
                                            ' The warning is only needed when a nonzero total
                                            ' should have been converted but no rate was found.
                                            If rowTotal <> 0 AndAlso localRate Is Nothing AndAlso
                                               supplierInvoiceLocalCurrencySettings.Converts(supplierinvoicedetails.Currency) Then

                                                warnNoRateRowToTransact = True
                                            End If
                                        End If
                                        ' Each project row adds its amount here whichever branch
                                        ' produced it, so this dictionary always holds the full
                                        ' per-project sum.
                                        If Not accrualAmountsFortnoxIdDictionary.ContainsKey(projectId) Then
                                            accrualAmountsFortnoxIdDictionary.Add(projectId, rowTotal)
                                        Else
                                            accrualAmountsFortnoxIdDictionary(projectId) += rowTotal
                                        End If
                                    End If
                                End If
                            Next
                            If warnNoRateRowToTransact Then
                                Log.Warning(
                                    "Fortnox supplier invoice import: no rate for supplier invoice {GivenNumber} (Currency: {Currency}, CurrencyRate: {CurrencyRate}, CurrencyUnit: {CurrencyUnit}). The rows without Debit and Credit are written with their Total in the invoice currency.",
                                    supplierinvoicedetails.GivenNumber, supplierinvoicedetails.Currency, supplierinvoicedetails.CurrencyRate, supplierinvoicedetails.CurrencyUnit)
                            End If

                            ' Each key yields one table row. Example: project 10 has a row with
                            ' Debit 100 and a Total-only row of 50. Then sum.Value is 150 and
                            ' totalWithoutRate is 50, so FortnoxProjectSum gets (50, 100,
                            ' localRate).
                            For Each sum As KeyValuePair(Of String, Decimal) In accrualAmountsFortnoxIdDictionary
                                _rowsAffected = 0
                                ' Together with the document number and company, these three
                                ' segment values form the key that the update matches.
                                Dim project0 As Object = getProjectSegments(sum.Key, 0)
                                Dim project1 As Object = getProjectSegments(sum.Key, 1)
                                Dim project2 As Object = getProjectSegments(sum.Key, 2)
                                Dim totalWithoutRate As Decimal = 0
                                ' When the project had no Total-only rows, TryGetValue leaves
                                ' totalWithoutRate at 0, and the whole sum goes in as the second
                                ' argument.
                                projectList.TryGetValue(sum.Key, totalWithoutRate)
                                Dim projectSum As Decimal =
                                    Core.Types.__SupplierInvoice.ImportedSupplierInvoiceLocalCurrency.FortnoxProjectSum(
                                        totalWithoutRate, sum.Value - totalWithoutRate, localRate)
                                Dim invoiceDate As String = supplierinvoicedetails.InvoiceDate
                                Dim supplierName As String = supplierinvoicedetails.SupplierName
                                ' A credit invoice is written as type "K"; anything else is
                                ' written as "F".
                                Dim invoiceType As String = CStr(IIf(CBool(supplierinvoicedetails.Credit), "K", "F"))
                                Dim invoiceNo As String = supplierinvoicedetails.InvoiceNumber
                                Dim documentNo As String = supplierinvoicedetails.GivenNumber
                                Dim sqlQuery As String = ""

                                ' Only incremental runs try the update. A full run never matches
                                ' existing rows and relies on the insert alone.
                                If Not isCreated Then
                                    sqlQuery = "update imported_supplierinvoice set " &
                                            "time_supplierinvoicedate = @invoicedate, " &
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
                                            "and int_project2 = @project2 "
                                    ' Uses the module-level query variable and conn2, which must
                                    ' already be open.
                                    query = New SqlClient.SqlCommand(sqlQuery, conn2)
                                    ' Left cuts each string to its column width; the invoice date
                                    ' is cut to 20 characters.
                                    query.Parameters.AddWithValue("@invoicedate", Left(invoiceDate, 20))
                                    query.Parameters.AddWithValue("@suppliername", Left(supplierName, FortnoxProjectLeaderMaxLength))
                                    query.Parameters.AddWithValue("@invoicetype", Left(invoiceType, 10))
                                    query.Parameters.AddWithValue("@sum", toSQLdec(projectSum))
                                    query.Parameters.AddWithValue("@total", toSQLdec(_supplierinvoicetotal))
                                    query.Parameters.AddWithValue("@invoiceno", Left(invoiceNo, FortnoxProjectLeaderMaxLength))
                                    query.Parameters.AddWithValue("@invoicetotal", toSQLdec(_supplierinvoicetotalsek))
                                    query.Parameters.AddWithValue("@documentno", toSQLint(documentNo))
                                    query.Parameters.AddWithValue("@company", toSQLint(__global__externalSyncConfig.Company))
                                    query.Parameters.AddWithValue("@project0", Convert.ToString(project0))
                                    query.Parameters.AddWithValue("@project1", Convert.ToString(project1))
                                    query.Parameters.AddWithValue("@project2", Convert.ToString(project2))
                                    _rowsAffected = query.ExecuteNonQuery
                                End If
                                ' Insert when the update was skipped or matched nothing. Only the
                                ' insert sets str_project, to the full project key.
                                If _rowsAffected = 0 Then
                                    sqlQuery = "INSERT INTO imported_supplierinvoice " &
                                            "(int_documentno, time_supplierinvoicedate, str_suppliername, str_supplierinvoicetype, dec_sum, dec_total, dec_invoice_total, str_supplierinvoiceno, int_company, int_project0, int_project1, int_project2, str_project) values (" &
                                            "@documentno, @invoicedate, @suppliername, @invoicetype, @sum, @total, @invoicetotal, @invoiceno, @company, @project0, @project1, @project2, @project)"
                                    query = New SqlClient.SqlCommand(sqlQuery, conn2)
                                    query.Parameters.AddWithValue("@documentno", toSQLint(documentNo))
                                    query.Parameters.AddWithValue("@invoicedate", Left(invoiceDate, 20))
                                    query.Parameters.AddWithValue("@suppliername", Left(supplierName, FortnoxProjectLeaderMaxLength))
                                    query.Parameters.AddWithValue("@invoicetype", Left(invoiceType, 10))
                                    query.Parameters.AddWithValue("@sum", toSQLdec(projectSum))
                                    query.Parameters.AddWithValue("@total", toSQLdec(_supplierinvoicetotal))
                                    query.Parameters.AddWithValue("@invoicetotal", toSQLdec(_supplierinvoicetotalsek))
                                    query.Parameters.AddWithValue("@invoiceno", Left(invoiceNo, FortnoxProjectLeaderMaxLength))
                                    query.Parameters.AddWithValue("@company", toSQLint(__global__externalSyncConfig.Company))
                                    query.Parameters.AddWithValue("@project0", Convert.ToString(project0))
                                    query.Parameters.AddWithValue("@project1", Convert.ToString(project1))
                                    query.Parameters.AddWithValue("@project2", Convert.ToString(project2))
                                    query.Parameters.AddWithValue("@project", sum.Key)
                                    _rowsAffected = query.ExecuteNonQuery
                                End If

                                ' More than one affected row means several rows share this
                                ' document, company and project key; it is only logged.
                                If _rowsAffected > 1 Then
                                    Log.Information("WARNING! externalSyncImportFortnox3Supplierinvoice: " _
                                                & "updatedRows = " & _rowsAffected & " on " & sqlQuery)
                                End If
                            Next
                    End Select

                    updatedRows = updatedRows + 1

                    ' The sync time is advanced after every written invoice until a Get fails,
                    ' not once at the end of the run.
                    If Not invoiceGetFailed Then
                        UpdateSyncTime(externalSyncConfig)
                    End If
                End If
            Next
        Loop While (page < toSQLint(supplierinvoiceinfo.TotalPages))

    End Sub
    ' End Supplierinvoice

    Private Sub InvokeFortnox3PriceListImport(
        ByVal externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig)
        ' Follows the same credential, status and LastModified setup as the supplier invoice
        ' import, against imported_pricelist.
        SetConnectionCredentials(externalSyncConfig)
        Dim isCreated As Boolean = __global__externalSyncConfig.Status = 2
        Dim lastSync As DateTime =
                initSync(isCreated,
                         "imported_pricelist")

        Dim connector As PriceListConnector = New PriceListConnector
        If Not isCreated Then
            connector.LastModified = ModiefiedTolerance(lastSync)
        End If
        connector.RequestXml = True
        connector.ResponseXml = True

        Dim page = 0
        Dim updatedRows As Integer = 0
        Dim info As PriceLists
        Do
            page = page + 1
            connector.Page = page
            ' A listing error aborts the import; price lists already written on earlier pages
            ' remain.
            info = connector.Find
            If connector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Pricelist: " & connector.Error.Message)
                Exit Sub
            End If

            Dim numberOfTaxes As Integer = info.TotalResources

            For Each tax As PriceListSubset In info.PriceListSubset
                ' Each price list is fetched in detail by its Code.
                Dim taxdetails As PriceList = connector.Get(tax.Code)

                ' A failed Get skips this price list only. Unlike the supplier invoice import,
                ' later price lists still call UpdateSyncTime.
                If connector.HasError Then
                    Log.Information(String.Format("Fortnox Error on price list import: {0}", connector.Error.Message))
                    Continue For
                End If

                Dim _rowsAffected As Integer = 0
                Dim query As String = ""

                ' The update matches on the truncated code and the company and changes only the
                ' name.
                If Not isCreated Then
                    query = "update imported_pricelist set " &
                            "str_name = @name " &
                            "where str_no = @no " _
                            & "and int_company = @company"
                    Dim updateCommand As New SqlClient.SqlCommand(query, conn2)
                    updateCommand.Parameters.AddWithValue("@name", Left(taxdetails.Description, FortnoxProjectLeaderMaxLength))
                    updateCommand.Parameters.AddWithValue("@no", Left(taxdetails.Code, FortnoxProjectLeaderMaxLength))
                    updateCommand.Parameters.AddWithValue("@company", __global__externalSyncConfig.Company)
                    _rowsAffected = updateCommand.ExecuteNonQuery
                End If
                ' An insert runs when the update was skipped on a full run or matched no row.
                If _rowsAffected = 0 Then
                    query = "INSERT INTO imported_pricelist " _
                            & "(str_no, str_name, int_company) values (" _
                            & "@no, @name, @company)"
                    Dim insertCommand As New SqlClient.SqlCommand(query, conn2)
                    insertCommand.Parameters.AddWithValue("@no", Left(taxdetails.Code, FortnoxProjectLeaderMaxLength))
                    insertCommand.Parameters.AddWithValue("@name", Left(taxdetails.Description, FortnoxProjectLeaderMaxLength))
                    insertCommand.Parameters.AddWithValue("@company", toSQLint(__global__externalSyncConfig.Company))
                    _rowsAffected = insertCommand.ExecuteNonQuery
                End If

                ' More than one affected row means duplicate codes exist for the company; it is
                ' only logged.
                If _rowsAffected > 1 Then
                    Log.Information("WARNING! externalSyncImportFortnox3Pricelist: " _
                                & "updatedRows = " & _rowsAffected & " on " & query)
                End If

                updatedRows = updatedRows + 1

                ' The sync time moves forward after every written price list, so a run stopped
                ' midway keeps its progress.
                UpdateSyncTime(externalSyncConfig)

            Next
        Loop While (page < toSQLint(info.TotalPages))

    End Sub
    ' End Pricelist

End Module

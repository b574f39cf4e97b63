' Imports Fortnox suppliers and vouchers into local SQL tables through paged API connectors.
' Suppliers are listed page by page, each full record is fetched, and it is written with an update
' keyed on number and company, falling back to an insert when no row changed. Vouchers are read
' per financial year, 500 per page; each full voucher is fetched and its rows are handed one by
' one to ProcessVoucherRow, while progress counts are written to external_sync_config. Each entry
' point calls SetConnectionCredentials before it reads the module-level
' __global__externalSyncConfig and uses the shared conn2 connection and query command. On
' incremental runs (status other than Full_Provisioning), only records modified since the date
' from initSync, adjusted by ModiefiedTolerance, are requested.
Imports ZalsaLio.Core.Services
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.Core.Infrastructure
Imports ZalsaLio.Core.SharedKernel.Enums
Imports ZalsaLio.ExternalSync.Fortnox
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Filters


Partial Module MelroroFortnox3

#Region "Suppliers"

    ''' <summary>
    ''' Imports suppliers page by page. On a full resync the update is skipped and every fetched
    ''' supplier is inserted. Otherwise each supplier is updated, then inserted if no row matched.
    ''' An error on a list page throws and ends the whole import, while an error on one supplier is
    ''' only logged.
    ''' </summary>
    Private Sub InvokeFortnox3SuppliersImport(externalSyncConfig As ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        Dim status As Integer? = __global__externalSyncConfig.Status
        ' status is Integer?, so comparing a null status yields Nothing, which becomes False here;
        ' a null status is treated as an incremental run.
        Dim resync As Boolean = (status = SyncStatus.Full_Provisioning)
        Dim currDate As Date = initSync(resync, "imported_supplier")

        ' --- Supplier Connector ---
        Dim supplierConnector = New SupplierConnector
        supplierConnector.RequestXml = True
        supplierConnector.ResponseXml = True


        ' A fixed ascending sort by supplier number gives a defined order across the separate page
        ' requests below.
        supplierConnector.SortBy = By.Supplier.SupplierNumber
        supplierConnector.SortOrder = SqlClient.SortOrder.Ascending
        If Not resync Then
            ' Only incremental runs filter on modification time; a resync fetches every supplier.
            supplierConnector.LastModified = ModiefiedTolerance(currDate)
        End If

        Dim suppliers As Suppliers
        Dim noSuppliersUpdated As Integer = 0
        Dim currPage As Integer = 1
        Dim supplierItem As SupplierSubset
        Dim supplierRespons As String
        Dim updatedRows As Int32

        ' The body runs before TotalPages is known, so page 1 is always requested. With TotalPages
        ' = 3, pages 1, 2 and 3 are read, and currPage 4 ends the loop.
        Do
            supplierConnector.Page = currPage
            suppliers = supplierConnector.Find()

            ' Throwing here stops all later pages, but rows written for earlier pages stay in the
            ' table.
            If supplierConnector.HasError Then
                Throw New Exception("ERROR externalSyncImportFortnox3Suppliers: " & supplierConnector.Error.Message)
            End If

            Dim totalResource = suppliers.TotalResources

            For Each supplierItem In suppliers.SupplierSubset
                ' The list holds only a subset of fields, so each supplier costs one more API call
                ' for the full record.
                Dim Supplier As Supplier = supplierConnector.Get(supplierItem.SupplierNumber)

                ' A failed single fetch is logged and skipped; the counter and the sync time are
                ' not advanced for it.
                If supplierConnector.HasError Then
                    Log.Information(String.Format("Fortnox Error on supplier import: {0} supplieritem: {1}", supplierConnector.Error.Message, supplierItem.SupplierNumber.ToString))
                Else
                    supplierRespons = ""

                    ' Resetting to 0 makes a resync go straight to the insert below, and an
                    ' incremental run insert only when its update matched nothing.
                    updatedRows = 0

                    '----------------------------------------------
                    '--- Update
                    '----------------------------------------------

                    If Not resync Then
                        ' The row is matched by supplier number and company; int_ocr_supplier and
                        ' str_document are set to empty string literals instead of parameters.
                        supplierRespons = "update imported_supplier " &
                        "set str_organisation_number = @organisationNumber, " &
                        "str_bgiro = @bgiro, " &
                        "str_pgiro = @pgiro, " &
                        "str_telephone = @telephone, " &
                        "str_telephone2 = @telephone2, " &
                        "str_name = @name, " &
                        "str_our_customer_number = @ourCustomerNumber, " &
                        "str_mailing_address = @mailingAddress, " &
                        "str_mailing_address2 = @mailingAddress2, " &
                        "str_zipcode = @zipcode, " &
                        "str_city = @city, " &
                        "str_code_of_terms_of_payment = @termsOfPayment, " &
                            "int_ocr_supplier = '" &
                            "', " &
                            "str_document = '" &
                            "', " &
                            "str_www = @www, " &
                            "str_email = @email, " &
                            "str_preacct = @preacct, " &
                            "int_inactive = @inactive " &
                            "where str_number = @number " &
                            "and int_company = @company"
                        query = New SqlClient.SqlCommand(supplierRespons, conn2)
                        AddSupplierParameters(query, Supplier)
                        ' ExecuteNonQuery returns the affected row count, so 0 means no stored row
                        ' has this number for this company.
                        updatedRows = query.ExecuteNonQuery
                    End If

                    '----------------------------------------------
                    '--- Insert
                    '----------------------------------------------
                    If updatedRows = 0 Then
                        ' On a resync this insert runs for every supplier, without checking for an
                        ' existing row.
                        supplierRespons = "insert into imported_supplier " &
                        "(str_number, str_organisation_number, str_bgiro, str_pgiro, str_telephone, str_telephone2, " &
                        "str_name, str_our_customer_number, str_mailing_address, str_mailing_address2, str_zipcode, str_city, " &
                        "str_code_of_terms_of_payment, int_ocr_supplier, str_document, " &
                        "str_www, str_email, int_company, str_preacct, int_inactive) " &
                        "values (@number, " &
                        "@organisationNumber, " &
                        "@bgiro, " &
                        "@pgiro, " &
                        "@telephone, " &
                        "@telephone2, " &
                        "@name, " &
                        "@ourCustomerNumber, " &
                        "@mailingAddress, " &
                        "@mailingAddress2, " &
                        "@zipcode, " &
                        "@city, " &
                        "@termsOfPayment, " &
                        "'', '" &
                            "', " &
                            "@www, " &
                            "@email, " &
                            "@company, " &
                            "@preacct, " &
                            "@inactive)"
                        query = New SqlClient.SqlCommand(supplierRespons, conn2)
                        AddSupplierParameters(query, Supplier)
                        updatedRows = query.ExecuteNonQuery
                    End If

                    ' More than one affected row means several stored rows share this number and
                    ' company; this is only logged and the import goes on.
                    If updatedRows > 1 Then
                        Log.Information("WARNING! externalSyncImportFortnox3Suppliers: updatedRows = " & updatedRows & " on " & supplierRespons)
                    End If
                    noSuppliersUpdated = noSuppliersUpdated + 1
                    ' The sync time is refreshed after each stored supplier, not once at the end.
                    UpdateSyncTime(externalSyncConfig)
                End If
            Next

            currPage += 1
        Loop While currPage <= toSQLint(suppliers.TotalPages)
    End Sub

    ''' <summary>
    ''' Binds the supplier fields used by both the update and the insert, cutting each string with
    ''' Left to a fixed width; for example, a 40-character Address1 is stored as its first 35
    ''' characters.
    ''' </summary>
    Private Sub AddSupplierParameters(command As SqlClient.SqlCommand, item As Supplier)
        command.Parameters.AddWithValue("@number", Left(item.SupplierNumber, 255))
        command.Parameters.AddWithValue("@organisationNumber", Left(item.OrganisationNumber, 14))
        command.Parameters.AddWithValue("@bgiro", Left(item.BG, 34))
        command.Parameters.AddWithValue("@pgiro", Left(item.PG, 13))
        command.Parameters.AddWithValue("@telephone", Left(item.Phone1, 255))
        command.Parameters.AddWithValue("@telephone2", Left(item.Phone2, 255))
        command.Parameters.AddWithValue("@name", Left(item.Name, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@ourCustomerNumber", Left(item.OurCustomerNumber, 20))
        command.Parameters.AddWithValue("@mailingAddress", Left(item.Address1, 35))
        command.Parameters.AddWithValue("@mailingAddress2", Left(item.Address2, 35))
        command.Parameters.AddWithValue("@zipcode", Left(item.ZipCode, 12))
        command.Parameters.AddWithValue("@city", Left(item.City, 24))
        command.Parameters.AddWithValue("@termsOfPayment", Left(item.TermsOfPayment, 8))
        command.Parameters.AddWithValue("@www", Left(item.WWW, 160))
        command.Parameters.AddWithValue("@email", Left(item.Email, 70))
        command.Parameters.AddWithValue("@preacct", Left(item.PreDefinedAccount, 6))
        ' An Active value equal to "true" stores int_inactive 0; any other value stores 1.
        command.Parameters.AddWithValue("@inactive", IIf(item.Active = "true", 0, 1))
        ' The company comes from the global config, the same value the update uses in its where
        ' clause.
        command.Parameters.AddWithValue("@company", toSQLint(__global__externalSyncConfig.Company))
    End Sub

#End Region

#Region "Vouchers"

    ''' <summary>
    ''' Imports vouchers into imported_voucher, passing the comma-separated Parameter3 list on to
    ''' every row. A resync takes financial years newest first; an incremental run takes them oldest
    ''' first.
    ''' </summary>
    Private Sub InvokeFortnox3VoucherImport(externalSyncConfig As ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        Dim resync As Boolean = (__global__externalSyncConfig.Status = SyncStatus.Full_Provisioning)
        Dim igonreAccountsArray() As String = Split(__global__externalSyncConfig.Parameter3, ",")
        Dim table As String = "imported_voucher"
        Dim currDate As Date = initSync(resync, table)
        ' The pre-invoice income accounts are read once here and shared by every voucher row of
        ' every year.
        Dim preInvoiceIncomeAccounts As List(Of String) = SyncExtension.Export.Extensions.GetCompanyPreInvoiceIncomeAccounts(externalSyncConfig, conn2)

        Dim financialYearConnector = New FinancialYearConnector
        financialYearConnector.RequestXml = True
        financialYearConnector.ResponseXml = True

        financialYearConnector.SortBy = By.FinancialYear.Year
        financialYearConnector.SortOrder = IIf(resync, SqlClient.SortOrder.Descending, SqlClient.SortOrder.Ascending)

        Dim financialYears As FinancialYears = financialYearConnector.Find()

        For Each financialYearItem As FinancialYearSubset In financialYears.FinancialYearSubset
            ProcessFinacialYear(resync, currDate, financialYearItem, igonreAccountsArray, table, preInvoiceIncomeAccounts)
        Next

    End Sub

    ''' <summary>
    ''' Works like the voucher import but writes to imported_voucher_all and passes the fixed marker
    ''' below in place of the Parameter3 list.
    ''' </summary>
    Private Sub InvokeFortnox3AllVoucherImport(externalSyncConfig As ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)
        Dim resync As Boolean = (__global__externalSyncConfig.Status = SyncStatus.Full_Provisioning)
        ' Split with no comma in the input returns a one-element array holding "includeAll".
        Dim igonreAccountsArray() As String = Split("includeAll", ",")
        Dim table As String = "imported_voucher_all"
        Dim currDate As Date = initSync(resync, table)
        Dim preInvoiceIncomeAccounts As List(Of String) = SyncExtension.Export.Extensions.GetCompanyPreInvoiceIncomeAccounts(externalSyncConfig, conn2)

        Dim financialYearConnector = New FinancialYearConnector
        financialYearConnector.RequestXml = True
        financialYearConnector.ResponseXml = True

        financialYearConnector.SortBy = By.FinancialYear.Year
        financialYearConnector.SortOrder = IIf(resync, SqlClient.SortOrder.Descending, SqlClient.SortOrder.Ascending)

        Dim financialYears As FinancialYears = financialYearConnector.Find()

        For Each financialYearItem As FinancialYearSubset In financialYears.FinancialYearSubset
            ProcessFinacialYear(resync, currDate, financialYearItem, igonreAccountsArray, table, preInvoiceIncomeAccounts)
        Next
    End Sub

    ''' <summary>
    ''' Imports all vouchers of one financial year. Any exception is caught here, so a failure ends
    ''' only this year and the caller moves on to the next one.
    ''' </summary>
    Private Sub ProcessFinacialYear(resync As Boolean, currDate As Date, financialYearItem As FinancialYearSubset, igonreAccountsArray() As String, table As String, preInvoiceIncomeAccounts As List(Of String))

        ' For example, table "imported_voucher_all" gives "externalSyncImportFortnox3AllVoucher",
        ' and any other table name gives "externalSyncImportFortnox3Voucher".
        Dim syncLogName As String = If(table.Equals("imported_voucher_all"), "externalSyncImportFortnox3AllVoucher", "externalSyncImportFortnox3Voucher")

        Try
            ' --- Voucher Connector ---
            Dim voucherConnector = New VoucherConnector
            ' get only rows that have changed since last sync
            If Not resync Then voucherConnector.LastModified = ModiefiedTolerance(currDate)

            ' Restricts the voucher listing to this one financial year.
            voucherConnector.FinancialYearID = financialYearItem.Id

            Dim currPage As Integer = 1
            Dim vouchers As Vouchers

            Dim total As String
            Dim counter = 0

            Do
                ' At 500 per page, a year with 1200 vouchers yields TotalPages 3.
                voucherConnector.Limit = 500
                voucherConnector.Page = currPage
                Log.Debug("Fetching vouchers from financial year: {@financialYearItem}, page {Page}", financialYearItem, currPage)
                vouchers = voucherConnector.Find()
                If voucherConnector.HasError Then
                    Log.Error(String.Format("ERROR {0}: Error code {1}, Error {2}, Message {3}", syncLogName, voucherConnector.Error.Code, voucherConnector.Error.Error, voucherConnector.Error.Message))
                    Log.Information("voucherConnector: " & voucherConnector.ToString())
                    ' Exit Do ends paging for this year only; vouchers stored from earlier pages
                    ' are kept.
                    Exit Do
                End If

                total = vouchers.TotalResources
                For Each voucherItem As VoucherSubset In vouchers.VoucherSubset

                    ProcessVoucherItem(resync, voucherConnector, voucherItem, igonreAccountsArray, table, syncLogName, preInvoiceIncomeAccounts)

                    counter += 1

                    ' Progress is written once per voucher. counter restarts at 0 for each year,
                    ' so with 1200 vouchers it climbs to 1200 against a total of 1200, then starts
                    ' again from 1 in the next year.
                    query = New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate(), int_total_units = @total, int_processed_units = @processed  where id = @id", conn2)
                    query.Parameters.AddWithValue("@total", total)
                    query.Parameters.AddWithValue("@processed", counter)
                    query.Parameters.AddWithValue("@id", __global__externalSyncConfig.Id)
                    query.ExecuteNonQuery()
                Next
                currPage += 1
            Loop While currPage <= toSQLint(vouchers.TotalPages)
        Catch ex As Exception
            ' Catching here keeps one failing year from stopping the loop over the remaining
            ' years.
            Log.Error(ex, $"Error on importing vouchers {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}")
        End Try
    End Sub


    ''' <summary>
    ''' Fetches one full voucher by series and number and hands each of its rows to
    ''' ProcessVoucherRow. Connector errors and exceptions are logged, so the caller's loop goes on
    ''' to the next voucher.
    ''' </summary>
    Private Sub ProcessVoucherItem(resync As Boolean, voucherConnector As VoucherConnector, voucherItem As VoucherSubset, igonreAccountsArray() As String, table As String, syncLogName As String, preInvoiceIncomeAccounts As List(Of String))

        Log.Debug("Fetching voucher from: {@voucherItem}", voucherItem)
        Try
            ' -- real call from the API ---
            Dim voucher As Entities.Voucher = voucherConnector.Get(voucherItem.VoucherSeries, voucherItem.VoucherNumber)

            If voucherConnector.HasError Then
                Log.Error(String.Format("Fortnox Error on voucher import with VoucherSeries = {0}, VoucherNumber = {1} and Error message: {2}", voucherItem.VoucherSeries, voucherItem.VoucherNumber, voucherConnector.Error.Message))
            Else
                Log.Debug("Voucher is: {@voucher}", voucher)

                ' A missing voucher without a connector error is skipped without writing any rows.
                If voucher Is Nothing Then Exit Sub
                Dim noItemsUpdated As Integer = 0
                ' --- Loop Voucher Rows ---
                For Each voucherRow As VoucherRow In voucher.VoucherRows
                    ' The index is passed before it is incremented, so the first row receives 0,
                    ' the second 1, and so on.
                    ProcessVoucherRow(voucher, voucherRow, igonreAccountsArray, noItemsUpdated, resync, table, syncLogName, preInvoiceIncomeAccounts)
                    noItemsUpdated = noItemsUpdated + 1
                Next
            End If
        Catch ex As Exception
            Log.Error(ex, ex.Message)
        End Try
    End Sub

#End Region

End Module

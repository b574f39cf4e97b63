' Pulls cost centres, suppliers and vouchers from Fortnox through the API library connectors and
' writes them into local imported_* tables over the shared connection conn2, using the
' module-level query command. Each entry point first calls SetConnectionCredentials and then
' initSync, which returns the timestamp that later limits the fetch to records changed since then.
' Sync status and company are read from __global__externalSyncConfig, not from the parameter. Cost
' centres and suppliers are listed page by page, each item is fetched in full, and it is stored by
' trying an UPDATE and falling back to an INSERT when no row matched. Vouchers are handed to
' ProcessFinacialYear one financial year at a time.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports TorraNor.RekylCommon

Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Import
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export
Imports Serilog
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Partial Module MelroroFortnox3


    ''' <summary>
    ''' Imports cost centres into imported_profitcentre, keyed on code and company. The sync time is
    ''' only recorded when every page was read; a failed page lookup logs and leaves through Exit
    ''' Sub before UpdateSyncTime.
    ''' </summary>
    Private Sub InvokeFortnox3ProfitCentres(externalSyncConfig As ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        Dim lastModified As DateTime
        ' A Resync status switches off the modified-since filter and the UPDATE step, so every
        ' fetched cost centre goes straight to INSERT.
        Dim onlyCheckIfNotPresent As Boolean = __global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync

        lastModified =
            initSync(onlyCheckIfNotPresent,
                      "imported_profitcentre")

        Dim costCenterConn = New CostCenterConnector()

        If Not onlyCheckIfNotPresent Then
            ' Only an incremental run narrows the listing to cost centres changed since the last
            ' sync, with the stored time adjusted by ModiefiedTolerance.
            costCenterConn.LastModified = CDate(ModiefiedTolerance(lastModified))
        End If

        costCenterConn.RequestXml = True
        costCenterConn.ResponseXml = True

        Dim costCenterPage As CostCenters
        Dim pageIndex As Integer = 0
        Dim costCenterItemCount As Integer = 0
        ' pageIndex is raised before each request, so the first page asked for is 1 and the loop
        ' ends once the last page has been read; with TotalPages = 3, pages 1, 2 and 3 are fetched
        ' and the test 3 < 3 stops it.
        Do
            pageIndex += 1
            costCenterConn.Page = pageIndex
            costCenterPage = costCenterConn.Find()

            If costCenterConn.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3ProfitCentres: " & costCenterConn.[Error].Message)
                Exit Sub
            End If

            Dim pageCount As Integer = costCenterPage.TotalResources

            For Each costCenterItem As CostCenterSubset In costCenterPage.CostCenterSubset
                ' The page only holds subsets, so each code is fetched again to get Description
                ' and Active.
                Dim fullCostCenter As CostCenter = costCenterConn.[Get](costCenterItem.Code)

                ' A failed single lookup is only logged; that cost centre is skipped and the rest
                ' of the page continues.
                If costCenterConn.HasError Then
                    Log.Information($"Fortnox Error on cost center import: {costCenterConn.[Error].Message} cost center item: {costCenterItem.Code.ToString()}")
                Else


                    Dim passive As Integer
                    ' Only the exact text "false" marks a cost centre inactive (1); any other
                    ' value, including an empty one, gives 0.
                    passive = (If(fullCostCenter.Active <> "false", 0, 1))

                    Dim result As Integer = 0
                    Dim sql As String = ""
                    ' In incremental mode an existing row is updated first; ExecuteNonQuery
                    ' reports how many rows matched the code and company.
                    If Not onlyCheckIfNotPresent Then
                        sql = "update imported_profitcentre set " &
                        "str_name = @name, " &
                        "time_modified = getdate(), " &
                        "int_inactive = " & toSQLint(passive) &
                        "where str_code = @code " &
                        "and int_company = '" & toSQLint(__global__externalSyncConfig.Company) & "'"

                        query = New SqlCommand(sql, conn2)
                        query.Parameters.AddWithValue("@name", Left(fullCostCenter.Description, 255))
                        ' Code is cut to 6 characters here and in the INSERT, so two codes sharing
                        ' their first 6 characters land on the same row.
                        query.Parameters.AddWithValue("@code", Left(fullCostCenter.Code, 6))
                        result = query.ExecuteNonQuery()
                    End If

                    ' Zero affected rows means no match, or a resync where the UPDATE was skipped,
                    ' so a new row is inserted with both timestamps set to the database's current
                    ' time.
                    If result = 0 Then
                        sql = "INSERT INTO imported_profitcentre (str_code, " &
                                "str_name, " &
                                "int_company, " &
                                "time_created, " &
                                "time_modified, " &
                                "int_inactive" &
                                ") values (" &
                                "@code, " &
                                "@name, " &
                                "'" & toSQLint(__global__externalSyncConfig.Company) & "', " &
                                "getdate(), " &
                                "getdate(), " &
                                toSQLint(passive) &
                                ")"

                        query = New SqlCommand(sql, conn2)
                        query.Parameters.AddWithValue("@code", Left(fullCostCenter.Code, 6))
                        query.Parameters.AddWithValue("@name", Left(fullCostCenter.Description, 255))
                        result = query.ExecuteNonQuery()
                    End If

                    ' More than one row for the same code and company is only logged, and the
                    ' statement that ran is included.
                    If result > 1 Then
                        Log.Information("WARNING! externalSyncImportFortnox3ProfitCentres: updatedRows = " & result & " on " & sql)
                    End If

                    ' Counts only cost centres that were written, not the ones skipped after a
                    ' lookup error.
                    costCenterItemCount += 1
                End If
            Next

        Loop While pageIndex < toSQLint(costCenterPage.TotalPages)
        ' Reached only after the last page, so a run that left early keeps the old sync time and
        ' is retried from it next time.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)

    End Sub

    ''' <summary>
    ''' Imports suppliers into imported_supplier keyed on supplier number and company, with the same
    ''' update-then-insert flow as cost centres. A failed page lookup here throws instead of
    ''' logging, which also skips UpdateSyncTime.
    ''' </summary>
    Private Sub InvokeFortnox3SuppliersImport(externalSyncConfig As ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        Dim syncStatus As Integer? = __global__externalSyncConfig.Status

        Dim lastModified As DateTime
        Dim onlyCheckIfNotPresent As Boolean = syncStatus = ZalsaLio.Core.Types.Enums.SyncStatus.Resync

        lastModified =
            initSync(onlyCheckIfNotPresent,
                      "imported_supplier")

        Dim suppConnector = New SupplierConnector()
        suppConnector.RequestXml = True
        suppConnector.ResponseXml = True
        ' Sorting by name keeps the order of pages stable while they are walked one after another.
        suppConnector.SortBy = Sort.By.Supplier.Name
        suppConnector.SortOrder = Sort.Order.Ascending

        If Not onlyCheckIfNotPresent Then
            suppConnector.LastModified = CDate(ModiefiedTolerance(lastModified))
        End If
        ' Here pageIndex starts at 1 and is raised after each page; the loop runs while it is at
        ' most TotalPages, so with 3 pages it requests 1, 2 and 3 and stops at 4.
        Dim pageIndex As Integer = 1
        Dim supplierPage As Suppliers
        Dim supplierCount As Integer = 0

        Do
            suppConnector.Page = pageIndex
            supplierPage = suppConnector.Find()

            ' Unlike single lookups, a failed page request aborts the whole supplier import with
            ' an exception for the caller.
            If suppConnector.HasError Then
                Throw New Exception("ERROR externalSyncImportFortnox3Suppliers: " & suppConnector.[Error].Message)
            End If

            Dim pageCount As Integer = supplierPage.TotalResources
            For Each supplierItem As SupplierSubset In supplierPage.SupplierSubset
                ' Each supplier is fetched in full by number because the page subset lacks the
                ' address, payment and account fields written below.
                Dim fullSupplier As Supplier = suppConnector.Get(supplierItem.SupplierNumber)

                If suppConnector.HasError Then
                    Log.Information($"Fortnox Error on supplier import: {suppConnector.[Error].Message} supplieritem: {supplierItem.SupplierNumber.ToString()}")
                Else
                    Dim sql As String = ""
                    Dim result As Integer = 0
                    If Not onlyCheckIfNotPresent Then
                        ' The OCR and document columns are overwritten with empty strings on every
                        ' update. Only Active equal to "true" gives int_inactive 0; anything else
                        ' gives 1, the reverse test from the cost centre import.
                        sql = "update imported_supplier set " &
                              "str_organisation_number = @orgnr, " &
                              "str_bgiro = @bg, " &
                              "str_pgiro = @pg, " &
                              "str_telephone = @phone1, " &
                              "str_telephone2 = @phone2, " &
                              "str_name = @name, " &
                              "str_our_customer_number = @ourcustno, " &
                              "str_mailing_address = @addr1, " &
                              "str_mailing_address2 = @addr2, " &
                              "str_zipcode = @zip, " &
                              "str_city = @city, " &
                              "str_code_of_terms_of_payment = @terms, " &
                              "int_ocr_supplier = '', " &
                              "str_document = '" &
                              "', str_www = @www" &
                              ", str_email = @email" &
                              ", str_preacct = @preacct" &
                              ", int_inactive = " & IIf(fullSupplier.Active = "true", 0, 1) & " " &
                              "where str_number = @number " &
                              "and int_company = '" & toSQLint(__global__externalSyncConfig.Company) & "'"

                        query = New SqlCommand(sql, conn2)
                        AddSupplierParameters(query, fullSupplier)
                        result = query.ExecuteNonQuery()
                    End If

                    ' Inserts when the UPDATE matched nothing or was skipped during a resync; the
                    ' same parameter set is attached again because each SqlCommand is new.
                    If result = 0 Then
                        ' The company value goes into the INSERT text as it stands, while the
                        ' UPDATE's WHERE clause passes it through toSQLint.
                        sql = "insert into imported_supplier (str_number, " &
                          "str_organisation_number, " &
                          "str_bgiro, " &
                          "str_pgiro, " &
                          "str_telephone, " &
                          "str_telephone2, " &
                          "str_name, " &
                          "str_our_customer_number, " &
                          "str_mailing_address, " &
                          "str_mailing_address2, " &
                          "str_zipcode, " &
                          "str_city, " &
                          "str_code_of_terms_of_payment, " &
                          "int_ocr_supplier, " &
                          "str_document, " &
                          "str_www, " &
                          "str_email, " &
                          "int_company, " &
                          "str_preacct, " &
                          "int_inactive" &
                          ") values (" &
                          "@number, " &
                          "@orgnr, " &
                          "@bg, " &
                          "@pg, " &
                          "@phone1, " &
                          "@phone2, " &
                          "@name, " &
                          "@ourcustno, " &
                          "@addr1, " &
                          "@addr2, " &
                          "@zip, " &
                          "@city, " &
                          "@terms, " &
                          "'" &
                          "', '" &
                          "', @www" &
                          ", @email" &
                          ", '" & __global__externalSyncConfig.Company &
                          "', @preacct" &
                          ", " & IIf(fullSupplier.Active = "true", 0, 1) &
                          ")"

                        query = New SqlCommand(sql, conn2)
                        AddSupplierParameters(query, fullSupplier)
                        result = query.ExecuteNonQuery()
                    End If

                    ' Duplicate rows for one supplier number and company show up here as a result
                    ' above 1 and are only logged.
                    If result > 1 Then
                        Log.Information("WARNING! externalSyncImportFortnox3Suppliers: updatedRows = " & result & " on " & sql)
                    End If

                    supplierCount += 1
                End If
            Next

            pageIndex += 1

        Loop While pageIndex <= toSQLint(supplierPage.TotalPages)
        ' Recorded only after every page was processed without a page-level exception.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)

    End Sub

    ''' <summary>
    ''' Fills every named parameter used by both supplier statements, so the UPDATE and INSERT must
    ''' keep the same parameter names. Each value is cut with Left to the width shown, e.g. a
    ''' 40-character address keeps its first 35.
    ''' </summary>
    Private Sub AddSupplierParameters(command As SqlCommand, fullSupplier As Supplier)
        command.Parameters.AddWithValue("@number", Left(fullSupplier.SupplierNumber, 255))
        command.Parameters.AddWithValue("@orgnr", Left(fullSupplier.OrganisationNumber, 14))
        command.Parameters.AddWithValue("@bg", Left(fullSupplier.BG, 34))
        command.Parameters.AddWithValue("@pg", Left(fullSupplier.PG, 13))
        command.Parameters.AddWithValue("@phone1", Left(fullSupplier.Phone1, 255))
        command.Parameters.AddWithValue("@phone2", Left(fullSupplier.Phone2, 255))
        ' Name width comes from the shared FortnoxProjectLeaderMaxLength constant rather than a
        ' literal.
        command.Parameters.AddWithValue("@name", Left(fullSupplier.Name, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@ourcustno", Left(fullSupplier.OurCustomerNumber, 20))
        command.Parameters.AddWithValue("@addr1", Left(fullSupplier.Address1, 35))
        command.Parameters.AddWithValue("@addr2", Left(fullSupplier.Address2, 35))
        command.Parameters.AddWithValue("@zip", Left(fullSupplier.ZipCode, 12))
        command.Parameters.AddWithValue("@city", Left(fullSupplier.City, 24))
        command.Parameters.AddWithValue("@terms", Left(fullSupplier.TermsOfPayment, 8))
        command.Parameters.AddWithValue("@www", Left(fullSupplier.WWW, 160))
        command.Parameters.AddWithValue("@email", Left(fullSupplier.Email, 70))
        command.Parameters.AddWithValue("@preacct", Left(fullSupplier.PreDefinedAccount, 6))
    End Sub

    ''' <summary>
    ''' Imports vouchers for every financial year into imported_voucher, skipping the accounts listed in
    ''' Parameter3.
    ''' </summary>
    Private Sub InvokeFortnox3VoucherImport(externalSyncConfig As ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        Dim resync As Boolean = __global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        ' Parameter3 holds a comma-separated list; each element is one account whose rows are skipped.
        Dim ignoreAccountsArray = Split(__global__externalSyncConfig.Parameter3, ",")
        Dim tableName As String = "imported_voucher"


        ' The returned timestamp is passed unchanged to every financial year and is not adjusted
        ' by ModiefiedTolerance here.
        Dim lastModified = initSync(resync, tableName)
        ' Read once and passed to each financial year so the lookup is not repeated per year.
        Dim companyPreInvoiceIncomeAccounts = Export.Extensions.GetCompanyPreInvoiceIncomeAccounts(externalSyncConfig, conn2)
        Dim connector = New FinancialYearConnector()
        connector.RequestXml = True
        connector.ResponseXml = True

        connector.SortBy = Sort.By.FinancialYear.FromDate
        ' IIf returns Object, so the chosen order is converted with CInt; a resync walks the
        ' newest years first, an incremental run the oldest first.
        connector.SortOrder =
            CInt(IIf(resync, SortOrder.Descending, SortOrder.Ascending))

        ' A single Find call lists the financial years; every entry it returns is processed in
        ' that order.
        Dim financialYearList = connector.Find()
        For Each financialYearItem As FinancialYearSubset In financialYearList.FinancialYearSubset
            ' Each year gets the same resync flag, timestamp, account list, target table and
            ' income accounts.
            ProcessFinacialYear(resync, lastModified, financialYearItem, ignoreAccountsArray, tableName, companyPreInvoiceIncomeAccounts)
        Next
    End Sub

    ''' <summary>
    ''' Same flow as InvokeFortnox3VoucherImport, differing only in the account list and the target
    ''' table.
    ''' </summary>
    Private Sub InvokeFortnox3AllVoucherImport(externalSyncConfig As ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        Dim resync As Boolean = __global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        ' The single value "includeAll" replaces the configured accounts, and rows go to
        ' imported_voucher_all instead of imported_voucher.
        Dim ignoreAccountsArray = Split("includeAll", ",")
        Dim tableName As String = "imported_voucher_all"


        ' initSync is given imported_voucher_all, so this import keeps its own sync state apart
        ' from imported_voucher.
        Dim lastModified = initSync(resync, tableName)
        Dim companyPreInvoiceIncomeAccounts = Export.Extensions.GetCompanyPreInvoiceIncomeAccounts(externalSyncConfig, conn2)
        Dim connector = New FinancialYearConnector()
        connector.RequestXml = True
        connector.ResponseXml = True

        connector.SortBy = Sort.By.FinancialYear.FromDate
        ' Resync processes the newest financial years first; an incremental run starts from the
        ' oldest.
        connector.SortOrder =
            CInt(IIf(resync, SortOrder.Descending, SortOrder.Ascending))

        Dim financialYearList = connector.Find()
        For Each financialYearItem As FinancialYearSubset In financialYearList.FinancialYearSubset
            ' Every year is written to imported_voucher_all, and the one-element list holding
            ' "includeAll" is passed in place of the configured accounts.
            ProcessFinacialYear(resync, lastModified, financialYearItem, ignoreAccountsArray, tableName, companyPreInvoiceIncomeAccounts)
        Next
    End Sub

End Module

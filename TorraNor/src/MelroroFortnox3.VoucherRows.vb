' Imports Fortnox vouchers for one financial year into the table given by the caller, row by row.
' ProcessFinacialYear pages through the voucher list and passes each entry to ProcessVoucherItem.
' ProcessVoucherItem fetches the full voucher and hands each row, with its zero-based index, to
' ProcessVoucherRow. ProcessVoucherRow works out a signed sum and a reference type and number,
' then updates a matching row or inserts a new one. All steps share the module-level query and
' conn2 and the current __global__externalSyncConfig, whose external_sync_config row receives
' progress and time_sync updates as the work goes on.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Windows.Forms
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports Serilog
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Utilities
Imports ZalsaLio.core.SyncServiceConfiguration
Imports ZalsaLio.Core.SharedKernel.helpers
Imports ZalsaLio.ExternalSync.Core.Utility
Imports Melroro.Tools.Pdf
Imports Microsoft.Extensions.DependencyInjection
Imports System.Text.RegularExpressions
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync

Partial Module MelroroFortnox3


#Region "Import"

    ' Vouchers
    Private Sub ProcessFinacialYear(ByVal resync As Boolean, ByVal currDate As Date, ByVal financialYearItem As APILibrary.Entities.FinancialYearSubset, ByVal ignoreAccountsArray As String(), ByVal table As String, preInvoiceIncomeAccounts As List(Of String))

        ' The log name is used only in log messages; any table other than "imported_voucher_all"
        ' gets the plain voucher name.
        Dim syncLogName As String = If(table.Equals("imported_voucher_all"), "externalSyncImportFortnox3AllVoucher", "externalSyncImportFortnox3Voucher")

        ' Any exception stops paging for the whole year; it is logged and not rethrown, so rows
        ' already written stay in place.
        Try
            Dim voucherConnector As New APILibrary.Connectors.VoucherConnector

            ' Outside resync, only vouchers modified since a time derived from currDate by
            ' ModiefiedTolerance are listed; on resync every voucher of the year is listed.
            If Not resync Then
                voucherConnector.LastModified = ModiefiedTolerance(currDate)
            End If
            voucherConnector.FinancialYearID = financialYearItem.Id

            ' Pages are 1-based, and processedUnits counts across all pages, so the first voucher
            ' on page 2 records 501.
            Dim page = 1
            Dim processedUnits = 0
            While True
                voucherConnector.Limit = 500
                voucherConnector.Page = page
                Log.Debug("Fetching vouchers from financial year: {@financialYearItem}, page {Page}", financialYearItem, page)
                Dim vouchers As APILibrary.Entities.Vouchers = voucherConnector.Find()

                ' An API error on a page ends the loop, and the remaining pages are skipped.
                If voucherConnector.HasError Then
                    Log.Error($"ERROR {syncLogName}: Error code {voucherConnector.Error.Code}, Error {voucherConnector.Error.Error}, Message {voucherConnector.Error.Message}")
                    Log.Information("voucherConnector: " & voucherConnector.ToString)
                    Exit While
                End If

                ' TotalResources is kept as a string and stored as the total for progress
                ' reporting.
                Dim totalUnits As String = vouchers.TotalResources
                For Each voucherItem In vouchers.VoucherSubset

                    ProcessVoucherItem(resync, voucherConnector, voucherItem, ignoreAccountsArray, table, syncLogName, preInvoiceIncomeAccounts)

                    processedUnits += 1
                    ' Progress is written after every voucher, so an interrupted run leaves the
                    ' last count reached.
                    query = New SqlCommand("update external_sync_config set time_sync = getdate(), int_total_units = @total_units, int_processed_units = " & processedUnits & "  where id = " & __global__externalSyncConfig.Id, conn2)
                    query.Parameters.AddWithValue("@total_units", If(totalUnits, ""))
                    query.ExecuteNonQuery()
                Next
                page += 1

                ' Paging ends once the next page number passes TotalPages: with 3 pages, page
                ' becomes 4 after page 3 and the loop exits.
                If page > toSQLint(vouchers.TotalPages) Then
                    Exit While
                End If
            End While

        Catch ex As Exception
            Log.Error(ex, $"Error on importing vouchers {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}")
        End Try

    End Sub

    Private Sub ProcessVoucherItem(resync As Boolean, voucherConnector As APILibrary.Connectors.VoucherConnector, voucherItem As APILibrary.Entities.VoucherSubset, ignoreAccountsArray() As String, table As String, syncLogName As String, preInvoiceIncomeAccounts As List(Of String))

        Log.Debug("Fetching voucher from: {@voucherItem}", voucherItem)
        Try
            ' The list gives only series and number, so each voucher's rows need this separate
            ' fetch.
            Dim voucher As APILibrary.Entities.Voucher = voucherConnector.Get(voucherItem.VoucherSeries, voucherItem.VoucherNumber)

            ' A failed fetch skips only this voucher; the caller goes on with the next list entry.
            If voucherConnector.HasError Then
                Log.Error($"Fortnox Error on voucher import with VoucherSeries = {voucherItem.VoucherSeries}, VoucherNumber = {voucherItem.VoucherNumber} and Error message: {voucherConnector.Error.Message}")
                Return
            End If

            Log.Debug("Voucher is: {@voucher}", voucher)
            If voucher Is Nothing Then Return


            ' int_row counts every row, including rows ProcessVoucherRow later skips, so a row's
            ' index depends only on its position in the voucher and can serve as part of the match
            ' key.
            Dim int_row = 0
            For Each voucherRow In voucher.VoucherRows
                ProcessVoucherRow(voucher, voucherRow, ignoreAccountsArray, int_row, resync, table, syncLogName, preInvoiceIncomeAccounts)
                int_row += 1
            Next

        Catch ex As Exception
            Log.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub ProcessVoucherRow(ByVal voucher As APILibrary.Entities.Voucher, ByVal voucherRow As APILibrary.Entities.VoucherRow, ByVal ignoreAccountsArray As String(), ByVal int_row As Integer, ByVal resync As Boolean, ByVal table As String, syncLogName As String, preInvoiceIncomeAccounts As List(Of String))
        ' Only for "imported_voucher", rows with project "0" or an empty project, or with an
        ' ignored account, are dropped; other tables keep every row.
        If table.Equals("imported_voucher") AndAlso (voucherRow.Project = "0" Or voucherRow.Project = "" Or ignoreAccountsArray.Contains(voucherRow.Account)) Then
            Return
        End If

        ' sql is declared outside the Try so the Catch can log the statement that failed.
        Dim sql As String = ""
        Try
            Dim referenceType_common As String = ""
            Dim referenceNumber_common As String = ""

            Dim type As String = voucher.ReferenceType
            Dim year As String = voucher.Year
            Dim verification As String = voucher.VoucherNumber
            ' The verification string joins series and number, e.g. series "A" and number "12"
            ' give "A12".
            Dim str_verification As String = voucher.VoucherSeries & voucher.VoucherNumber
            referenceNumber_common = voucher.ReferenceNumber


            ' INVOICE maps to "F" and SUPPLIERINVOICE to "L"; other types leave the type empty
            ' unless a later rule sets it.
            If voucher.ReferenceType = "INVOICE" Then
                referenceType_common = "F"
            ElseIf voucher.ReferenceType = "SUPPLIERINVOICE" Then
                referenceType_common = "L"
            End If

            Dim time_date As String = voucher.TransactionDate
            Dim str_info As String = voucherRow.Description & " " & voucherRow.TransactionInformation

            ' <decimal>. From fortnox documentation: <decimal>	Has two decimal places and decimal separator ,
            Dim dec_sum As Double = 0
            ' Debit is positive and credit negative: debit "0" with credit "150.50" becomes
            ' "150,50" and then -150.5. The conversion relies on the current culture reading ","
            ' as the decimal separator.
            If voucherRow.Debit = "0" Then
                dec_sum = -1 * CDbl(Replace(voucherRow.Credit, ".", ","))
            Else
                dec_sum = Replace(voucherRow.Debit, ".", ",")
            End If

            ' The project code is stored as three segments from getProjectSegments, with indexes
            ' 0, 1 and 2, and also whole in str_project.
            Dim int_project0 = getProjectSegments(voucherRow.Project, 0)
            Dim int_project1 = getProjectSegments(voucherRow.Project, 1)
            Dim int_project2 = getProjectSegments(voucherRow.Project, 2)

            Dim str_account_number = voucherRow.Account
            Dim int_deleted As Integer = 0
            ' Removed rows are still written, flagged with int_deleted 1 and a zero sum, so an
            ' existing row is zeroed rather than deleted.
            If voucherRow.Removed = "true" Then
                ' remove from revenue report by changing sum to zero.
                int_deleted = 1
                dec_sum = 0
            End If
            Dim rowsUpdated As Integer
            ' Without a reference number, the row text is searched: "Faktnr: 1234" gives F/1234
            ' and "LevFktnr: 567" gives L/567. If both are found, the supplier match wins because
            ' it is checked second.
            If voucher.ReferenceNumber = "" Then
                ' Alt string comparison, when ReferenceNumber ("fakturanummer"?) exists in string description ("Text").
                Dim match_invoice_number As Match = Regex.Match(str_info, "Faktnr: (\d+)")
                Dim match_invoice_number_supplier As Match = Regex.Match(str_info, "LevFktnr: (\d+)")
                If match_invoice_number.Success Then
                    referenceType_common = "F"
                    referenceNumber_common = match_invoice_number.Groups(1).Value
                End If
                If match_invoice_number_supplier.Success Then
                    referenceType_common = "L"
                    referenceNumber_common = match_invoice_number_supplier.Groups(1).Value
                End If

            End If

            Dim str_dim3 As String = voucherRow.CostCenter

            ' Pre-invoices
            rowsUpdated = 0
            ' Rows on pre-invoice income accounts lose any reference: the document number becomes
            ' NULL and the type becomes the literal "nothing".
            If preInvoiceIncomeAccounts.Contains(str_account_number) Then
                referenceNumber_common = Nothing
                referenceType_common = "nothing"
            End If

            ' accrual (periodisering)
            If type = "ACCRUAL" And voucher.Description.StartsWith("Periodisering av leverantörsfaktura ") Then
                referenceType_common = "L"
                referenceNumber_common = voucher.Description.Substring("Periodisering av leverantörsfaktura ".Length)
            End If

            ' if referenceNumber (which is converted to a fornox_importer document no) is too big convert it to null
            If referenceNumber_common IsNot Nothing Then
                ' Numbers beyond the Integer range, after passing through toSQLint, are dropped
                ' and stored as NULL.
                If Math.Abs(CDbl(toSQLint(referenceNumber_common))) > Integer.MaxValue Then referenceNumber_common = Nothing
            End If
            ' The update matches on document number (or NULL), row index, type, verification,
            ' series plus number, company, account and year. On resync the update is skipped,
            ' rowsUpdated stays 0 and every row is inserted.
            If resync = False Then
                sql = String.Format("update {0} set ", table) &
                    "time_date = @time_date, " &
                    "str_info = @str_info, " &
                    "dec_sum = '" & toSQLdec(dec_sum) & "', " &
                    "int_project0 = '" & int_project0 & "', " &
                    "int_project1 = '" & int_project1 & "', " &
                    "int_project2 = '" & int_project2 & "', " &
                    "str_project = @str_project, " &
                    "int_deleted = '" & int_deleted & "', " &
                    "dec_debit = '" & toSQLdec(voucherRow.Debit) & "', " &
                    "dec_credit = '" & toSQLdec(voucherRow.Credit) & "', " &
                    "str_referencetype = @str_referencetype, " &
                    "date_modified = getdate(), " &
                    "str_dim3 = @dim3 " &
                    "where int_documentno " & If(referenceNumber_common Is Nothing, "is null", "= '" & MelroroCommon.toSQLint(referenceNumber_common) & "'") & " " &
                    "and int_row = '" & toSQLint(int_row) & "' " &
                    "and str_type = @str_type " &
                    "and int_verification = @verification " &
                    "and str_verification = @str_verification " &
                    "and int_company = '" & toSQLint(__global__externalSyncConfig.Company) & "' " &
                    "and str_account_number = @account_number " &
                    "and str_yearid = @yearid "
                query = New SqlCommand(sql, conn2)
                query.Parameters.AddWithValue("@verification", If(verification, ""))
                query.Parameters.AddWithValue("@str_verification", If(str_verification, ""))
                query.Parameters.AddWithValue("@account_number", If(str_account_number, ""))
                query.Parameters.AddWithValue("@yearid", If(year, ""))
                query.Parameters.AddWithValue("@time_date", Left(If(time_date, ""), FortnoxProjectLeaderMaxLength))
                ' The row text is cut to 500 characters and the type to 60, the same limits the
                ' insert uses.
                query.Parameters.AddWithValue("@str_info", Left(If(str_info, ""), 500))
                query.Parameters.AddWithValue("@str_project", If(voucherRow.Project, ""))
                query.Parameters.AddWithValue("@str_referencetype", If(type, ""))
                query.Parameters.AddWithValue("@dim3", If(str_dim3, ""))
                query.Parameters.AddWithValue("@str_type", Left(If(referenceType_common, ""), 60))
                ' The affected-row count decides below whether an insert is needed.
                rowsUpdated = query.ExecuteNonQuery()
            End If

            ' An insert runs when the update was skipped or matched nothing. It writes the same
            ' values, with raw debit and credit next to the signed sum.
            If rowsUpdated = 0 Then
                sql = String.Format("INSERT INTO {0} (", table) &
                    "int_documentno, str_type, int_company, time_date, str_info, dec_sum, int_row, int_project0, int_project1, int_project2, str_project, str_account_number, str_yearid, int_deleted, int_verification, str_verification, str_dim3, dec_credit, dec_debit, str_referencetype ) values (" &
                    If(referenceNumber_common Is Nothing, "NULL", "'" & MelroroCommon.toSQLint(referenceNumber_common) & "'") & ", @str_type, '" &
                    toSQLint(__global__externalSyncConfig.Company) & "', @time_date, @str_info, '" &
                    toSQLdec(dec_sum) & "', '" &
                    toSQLint(int_row) & "', '" &
                    int_project0 & "', '" &
                    int_project1 & "', '" &
                    int_project2 & "', @str_project, @account_number, @yearid, '" &
                    int_deleted & "', @verification, @str_verification, @dim3, '" &
                    toSQLdec(voucherRow.Credit) & "', '" &
                    toSQLdec(voucherRow.Debit) & "', @str_referencetype)"
                query = New SqlCommand(sql, conn2)
                query.Parameters.AddWithValue("@account_number", If(str_account_number, ""))
                query.Parameters.AddWithValue("@yearid", If(year, ""))
                query.Parameters.AddWithValue("@verification", If(verification, ""))
                query.Parameters.AddWithValue("@str_verification", If(str_verification, ""))
                query.Parameters.AddWithValue("@dim3", If(str_dim3, ""))
                query.Parameters.AddWithValue("@str_type", Left(If(referenceType_common, ""), 60))
                query.Parameters.AddWithValue("@time_date", Left(If(time_date, ""), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_info", Left(If(str_info, ""), 500))
                query.Parameters.AddWithValue("@str_project", If(voucherRow.Project, ""))
                query.Parameters.AddWithValue("@str_referencetype", If(type, ""))
                rowsUpdated = query.ExecuteNonQuery()
            End If

            ' More than one affected row means the match key hit duplicates; this is only logged
            ' with the SQL, not treated as an error.
            If rowsUpdated > 1 Then
                Log.Information($"WARNING! {syncLogName}: updatedRows = " & rowsUpdated & " on " & sql)
            End If

            ' time_sync is touched after every row as well as after every voucher.
            query = New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & toSQLint(__global__externalSyncConfig.Id), conn2)
            query.ExecuteNonQuery()

        Catch ex As Exception
            ' A failure on one row is logged with its SQL, and the caller carries on with the next
            ' row.
            Log.Error(ex, ex.Message & "\nQuery: " & sql)
        End Try

    End Sub

#End Region


End Module

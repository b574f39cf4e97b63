' Copies chart-of-accounts entries and cost centres from the Fortnox API into the imported_account
' and imported_profitcentre tables for one company. Both routines take the same path: set
' credentials, choose full or incremental sync from the module-level config status, page through
' Find results, fetch each listed item in full with Get, then update a matching row or insert one
' when none matched. They share the module-level query command and the conn2 connection. After
' each stored item they call UpdateSyncTime. A failed page lookup ends the whole import, while a
' failed single-item lookup is logged and skipped.
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Classes
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Enums
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Util
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Fortnox
Imports System.Data.SqlClient
Imports Serilog

Partial Module MelroroFortnox3

    Private Sub InvokeFortnox3AccountsImport(externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        ' Status 2 means a full sync. The flag is read from the module-level config, not from the
        ' externalSyncConfig parameter.
        Dim isFullSync As Boolean = __global__externalSyncConfig.Status = 2
        ' initSync receives the sync mode and table name. On incremental runs its result, passed
        ' through ModiefiedTolerance, becomes the LastModified filter.
        Dim startSync = initSync(isFullSync, "imported_account")

        Dim fortnoxApiConnector = New AccountConnector()
        '' For debugging.
        fortnoxApiConnector.RequestXml = True
        fortnoxApiConnector.ResponseXml = True
        ' Only incremental runs are filtered by LastModified, so a full sync lists every account.
        If Not isFullSync Then fortnoxApiConnector.LastModified = ModiefiedTolerance(startSync)

        Dim pageCount = 0
        Dim syncedItems = 0
        Dim res As Accounts

        '' For each page.
        Do
            ' The counter is raised before Find, so the first request is page 1. The Do…Loop While
            ' tests after the body, so at least one page is always fetched. For example,
            ' TotalPages = 3 requests pages 1, 2 and 3.
            pageCount += 1

            fortnoxApiConnector.Page = pageCount

            res = fortnoxApiConnector.Find()

            ' Leaving on a page error keeps the rows already written from earlier pages. No
            ' further sync time is recorded for the remaining pages.
            If fortnoxApiConnector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3Accounts: " & fortnoxApiConnector.Error.Message)
                Exit Sub
            End If

            Dim totalResources = res.TotalResources

            For Each item In res.AccountSubset
                ' Find returns only a subset, so each account is re-read by number to get its
                ' settings. A failed Get is logged and the loop moves on to the next item.
                Dim theInvoice As Account = fortnoxApiConnector.Get(item.Number)
                If fortnoxApiConnector.HasError Then
                    Log.Information($"Fortnox Error on account import: {fortnoxApiConnector.Error.Message} account item: {item.Number.ToString}")
                Else
                    Dim updatedRows As Integer = 0
                    Dim strSQL As String = ""
                    Dim int_profitcentreallowed = 0
                    Dim int_projectallowed = 0

                    ' Only the exact string "true" maps to int_inactive = 0. Any other value,
                    ' including an empty one, stores 1.
                    Dim active = IIf(theInvoice.Active = "true", 0, 1)


                    ' Allowed, Inactivated and Locked map to 0, 1 and 2. An unmatched value keeps
                    ' the default 0.
                    Select Case theInvoice.ProjectSettings
                        Case AccountConnector.ProjectSettingsValue.Allowed
                            int_projectallowed = 0
                        Case AccountConnector.ProjectSettingsValue.Inactivated
                            int_projectallowed = 1
                        Case AccountConnector.ProjectSettingsValue.Locked
                            int_projectallowed = 2
                    End Select

                    Select Case theInvoice.CostCenterSettings
                        Case AccountConnector.CostCenterSettingsValue.Allowed
                            int_profitcentreallowed = 0
                        Case AccountConnector.CostCenterSettingsValue.Inactivated
                            int_profitcentreallowed = 1
                        Case AccountConnector.CostCenterSettingsValue.Locked
                            int_profitcentreallowed = 2
                    End Select

                    Dim str_text = theInvoice.Description

                    ' A full sync skips the update, so updatedRows stays 0 and every account is
                    ' inserted. An incremental run updates the row matching number and company
                    ' first.
                    If Not isFullSync Then
                        strSQL =
                            "update imported_account set str_text = @str_text, " &
                            "int_inactive = @int_inactive, " &
                            "int_projectallowed = @int_projectallowed, " &
                            "int_profitcentreallowed = @int_profitcentreallowed " &
                            "where str_number = @str_number " &
                            "and int_company = @int_company"

                        query = New SqlCommand(strSQL, conn2)
                        ' The description is cut to 255 characters, so a 300-character text is
                        ' stored as its first 255. The number is cut to its first 6 characters by
                        ' Left, and the insert below uses the same limits.
                        query.Parameters.AddWithValue("@str_text", If(str_text.Length > 255, str_text.Substring(0, 255), str_text))
                        query.Parameters.AddWithValue("@int_inactive", toSQLint(active))
                        query.Parameters.AddWithValue("@int_projectallowed", toSQLint(int_projectallowed))
                        query.Parameters.AddWithValue("@int_profitcentreallowed", toSQLint(int_profitcentreallowed))
                        query.Parameters.AddWithValue("@str_number", Left(theInvoice.Number, 6))
                        query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))

                        '' Perform an update first.
                        updatedRows = query.ExecuteNonQuery()
                    End If

                    ' The insert runs only when the update was skipped or matched no row.
                    If updatedRows = 0 Then
                        strSQL =
                            "insert into imported_account " &
                            "(str_number, str_text, int_inactive, int_projectallowed, int_profitcentreallowed, int_company ) " &
                            "values (@str_number, @str_text, @int_inactive, @int_projectallowed, @int_profitcentreallowed, @int_company)"

                        '' Perform insert as no exists.
                        query = New SqlCommand(strSQL, conn2)
                        query.Parameters.AddWithValue("@str_number", Left(theInvoice.Number, 6))
                        query.Parameters.AddWithValue("@str_text", If(str_text.Length > 255, str_text.Substring(0, 255), str_text))
                        query.Parameters.AddWithValue("@int_inactive", toSQLint(active))
                        query.Parameters.AddWithValue("@int_projectallowed", toSQLint(int_projectallowed))
                        query.Parameters.AddWithValue("@int_profitcentreallowed", toSQLint(int_profitcentreallowed))
                        query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))

                        updatedRows = query.ExecuteNonQuery()
                    End If

                    ' A count above 1 means several rows share the same number and company. This
                    ' is only logged, and processing continues.
                    If updatedRows > 1 Then
                        Log.Information("WARNING! externalSyncImportFortnox3Accounts: updatedRows = " & updatedRows & " on " & strSQL)
                    End If

                    syncedItems += 1

                    ' The sync time is written after every stored item, not once at the end, so an
                    ' early exit still leaves the last success recorded.
                    UpdateSyncTime(externalSyncConfig)

                End If
            Next

        Loop While pageCount < toSQLint(res.TotalPages)

    End Sub

    ''' <summary>
    ''' Mirrors the account import for cost centres, keyed by code and company.
    ''' </summary>
    Private Sub InvokeFortnox3ProfitCentres(externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        ' As with accounts, the full-sync decision reads the module-level config status.
        Dim isFullSync As Boolean = __global__externalSyncConfig.Status = 2
        Dim startSync = initSync(isFullSync, "imported_profitcentre")

        Dim fortnoxApiConnector = New CostCenterConnector
        ' LastModified is set before the debug flags here. The filter applies only to incremental
        ' runs, as in the account import.
        If Not isFullSync Then fortnoxApiConnector.LastModified = ModiefiedTolerance(startSync)

        '' For debugging.
        fortnoxApiConnector.RequestXml = True
        fortnoxApiConnector.ResponseXml = True

        Dim pageCount = 0
        Dim syncedItems = 0
        Dim res As CostCenters

        '' For each page.
        Do
            pageCount += 1

            fortnoxApiConnector.Page = pageCount
            ' The page is set first so each Find returns that page of cost centres.
            res = fortnoxApiConnector.Find()

            ' A page error stops the import and keeps the rows written from earlier pages.
            If fortnoxApiConnector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3ProfitCentres: " & fortnoxApiConnector.Error.Message)
                Exit Sub
            End If
            Dim totalResources = res.TotalResources

            For Each item In res.CostCenterSubset
                ' Each cost centre is re-read by code. A failed Get is logged and skipped.
                Dim theCustomer As CostCenter = fortnoxApiConnector.Get(item.Code)
                If fortnoxApiConnector.HasError Then
                    Log.Information($"Fortnox Error on cost center import: {fortnoxApiConnector.Error.Message} cost center item: {item.Code.ToString}")
                Else
                    ' This rule is the reverse of the account default. Only the exact string
                    ' "false" marks a centre inactive (1), and empty or other values count as
                    ' active (0).
                    Dim int_inactive As Integer = If(theCustomer.Active <> "false", 0, 1)

                    Dim updatedRows As Integer = 0
                    Dim strSQL As String = ""

                    ' In incremental mode the update also refreshes time_modified with the
                    ' database server's getdate().
                    If Not isFullSync Then
                        '' The code was already loaded.
                        strSQL =
                            "update imported_profitcentre set " &
                            "str_name = @str_name, " &
                            "time_modified = getdate(), " &
                            "int_inactive = @int_inactive " &
                            "where str_code = @str_code " &
                            "and int_company = @int_company"

                        query = New SqlCommand(strSQL, conn2)
                        ' Left caps the name at 255 and the code at 6 characters. Update and
                        ' insert use the same limits, so a truncated code still matches its
                        ' earlier row.
                        query.Parameters.AddWithValue("@str_name", Left(theCustomer.Description, 255))
                        query.Parameters.AddWithValue("@int_inactive", toSQLint(int_inactive))
                        query.Parameters.AddWithValue("@str_code", Left(theCustomer.Code, 6))
                        query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))

                        '' Perform an update first.
                        updatedRows = query.ExecuteNonQuery()
                    End If

                    ' The insert runs only when no row was updated, and on a full sync it always
                    ' runs.
                    If updatedRows = 0 Then
                        ' New rows get time_created and time_modified from the same server clock
                        ' call pattern, so both start equal.
                        strSQL =
                            "INSERT INTO imported_profitcentre (str_code, str_name, int_company, time_created, time_modified, int_inactive) " &
                            "values (@str_code, @str_name, @int_company, " &
                            "getdate(), " &
                              "getdate(), @int_inactive)"

                        query = New SqlCommand(strSQL, conn2)
                        query.Parameters.AddWithValue("@str_code", Left(theCustomer.Code, 6))
                        query.Parameters.AddWithValue("@str_name", Left(theCustomer.Description, 255))
                        query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                        query.Parameters.AddWithValue("@int_inactive", toSQLint(int_inactive))

                        '' Perform insert as no exists.
                        updatedRows = query.ExecuteNonQuery()
                    End If

                    ' More than one affected row means duplicate code and company rows. This is
                    ' only logged.
                    If updatedRows > 1 Then
                        Log.Information("WARNING! externalSyncImportFortnox3ProfitCentres: updatedRows = " & updatedRows & " on " & strSQL)
                    End If

                    syncedItems += 1

                    ' The sync time is recorded per stored cost centre, so progress survives a
                    ' later page failure.
                    UpdateSyncTime(externalSyncConfig)

                End If
            Next

        Loop While pageCount < toSQLint(res.TotalPages)

    End Sub

End Module

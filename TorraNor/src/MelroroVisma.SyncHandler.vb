' Moves data between the database and a Visma Administration company through the ADK wrapper.
' syncHandlerVisma dispatches on the configured resource type. ExportVisma walks pending
' external_sync rows and hands each one to processEntryVisma. ImportVisma upserts one ADK register
' into an imported_* table. Both go through openVismaPath, which keeps one company open in
' open_visma_path and switches only when the path changes. The code shares module state: the
' current config, adkError, the rs2 reader whose current row handleRowsOnSupplierInvoice reads,
' and the conn2/conn3 connections; the remaining functions load whole ADK registers into
' dictionaries.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports AdkNetWrapper
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Partial Module MelroroVisma

    ''' <summary>
    ''' Runs the Visma Administration resource type of __global__externalSyncConfig: the export (8)
    ''' or an import. The company stays open for the next run (openVismaPath); the sync loop closes it.
    ''' </summary>
    Public Sub syncHandlerVisma()
        ' Resource types outside both cases fall through and do nothing; of the numeric types,
        ' ImportVisma has registers for only three and logs the others.
        Select Case __global__externalSyncConfig.ResourceType
            Case ExternalSyncType.ExportVisma
                ExportVisma()
            Case 1 To 7, 9, 12, 14 To 18
                ImportVisma()
        End Select
    End Sub

    ' The imports of the registers whose fields the export (processEntryVisma) names: customers
    ' (ADK database 0), suppliers (12) and projects (10), each as "column=field", the key first.
    ' The records changed since time_sync (all on a resync) come from getAdkRecords.
    Private Sub ImportVisma()
        Dim db As Integer, table As String, columns As String()
        Select Case __global__externalSyncConfig.ResourceType
            Case ExternalSyncType.ImportVismaCustomer
                db = 0 : table = "imported_customer"
                columns = {"str_no=0", "str_assigner=1", "str_invoice_name=22", "str_invoice_address1=3", "str_invoice_address2=4", "str_invoice_postcode=6", "str_invoice_city=7", "str_invoice_phone=9", "str_invoice_mobile=88", "str_invoice_email=62", "str_pricelist=43", "str_corporateno=25"}
            Case ExternalSyncType.ImportVismaSuppliers
                db = 12 : table = "imported_supplier"
                columns = {"str_number=0", "str_name=1", "str_mailing_address=3", "str_mailing_address2=4", "str_zipcode=6", "str_city=7", "str_organisation_number=14"}
            Case ExternalSyncType.ImportVismaProjects
                db = 10 : table = "imported_project"
                columns = {"str_code_of_project=0", "str_name=1", "str_responsible_of_project=5", "str_customer_number=6", "str_customer_name=10", "str_note1=15"}
            Case Else
                Serilog.Log.Information("Visma import: no register for resource type " & __global__externalSyncConfig.ResourceType)
                Return
        End Select
        ' If the company cannot be opened the import stops quietly, and time_sync is left
        ' unchanged.
        If Not openVismaPath(__global__externalSyncConfig.Parameter1, __global__externalSyncConfig.Parameter2, __global__externalSyncConfig.Parameter5, __global__externalSyncConfig.Parameter6) Then Return

        ' Each entry is "column=ADK field index", so names holds only the SQL column names, with
        ' the key column at index 0.
        Dim names = columns.Select(Function(c) Split(c, "=")(0)).ToArray()
        ' For suppliers this gives "update imported_supplier set str_name = @str_name, ... where
        ' int_company = @int_company and str_number = @str_number"; the key column appears only in
        ' the where clause.
        Dim update = "update " & table & " set " & Join(names.Skip(1).Select(Function(n) n & " = @" & n).ToArray(), ", ") & " where int_company = @int_company and " & names(0) & " = @" & names(0)
        ' The insert lists every column including the key, so the parameter set built for the
        ' update also serves the insert.
        Dim insert = "insert into " & table & " (int_company, " & Join(names, ", ") & ") values (@int_company, @" & Join(names, ", @") & ")"
        Dim pData As Object = 0, timestampField As Object = 0, count = 0
        Try
            ' getAdkRecords leaves a handle to the first record in pData; any nonzero lRc skips
            ' the loop entirely.
            adkError = getAdkRecords(pData, db, __global__externalSyncConfig.Sync, __global__externalSyncConfig.Resync, table, __global__externalSyncConfig.Company, timestampField, Nothing)
            While adkError.lRc = 0
                ' A fresh command per record keeps parameters from accumulating across records.
                Dim cmd As New SqlCommand(update, conn3)
                cmd.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                For Each c In columns
                    Dim value As String = ""
                    adkError = Api.AdkGetStr(CInt(pData), CInt(Split(c, "=")(1)), value)
                    If adkError.lRc <> 0 Then handleAdkError(adkError, Api.ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
                    ' Values are trimmed of surrounding spaces before they become parameters.
                    cmd.Parameters.AddWithValue("@" & Split(c, "=")(0), Trim(value))
                Next
                ' Zero rows updated means the key is new for this company, so the same command,
                ' with its parameters, is rerun as the insert.
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.CommandText = insert
                    cmd.ExecuteNonQuery()
                End If
                count += 1
                ' The loop ends on the first nonzero result from AdkNext.
                adkError = Api.AdkNext(CInt(pData))
            End While
        Finally
            ' The record structure is freed even when a SQL or ADK call throws; pData stays 0 if
            ' getAdkRecords never set it.
            If pData <> 0 Then Api.AdkDeleteStruct(CInt(pData))
        End Try
        Serilog.Log.Information("Visma import: " & count & " records into " & table)
        ' Reached only if the loop finished without an exception, so a failed import leaves
        ' time_sync as it was.
        query = New SqlCommand("update external_sync_config set time_sync = getdate() where id = @config", conn3)
        query.Parameters.AddWithValue("@config", __global__externalSyncConfig.Id)
        query.ExecuteNonQuery()
    End Sub

    ' Parameter1 is the ADK (common files) path, as getVismaVariant takes it; Parameter2 the
    ' company path, Parameter5 and Parameter6 the user and password.
    Private Sub ExportVisma()
        ' Nothing is opened when the company has no pending entries.
        If Not externalSyncToProcessExists(__global__externalSyncConfig.Company) Then Return
        If Not openVismaPath(__global__externalSyncConfig.Parameter1, __global__externalSyncConfig.Parameter2, __global__externalSyncConfig.Parameter5, __global__externalSyncConfig.Parameter6) Then Return

        ' The object types processEntryVisma handles, on the retry schedule of the other exports.
        query = New SqlCommand("select * from external_sync with (nolock) where time_completed is null and int_company = @company and int_objecttype in (0,1,2,3,4,6) and ( (isnull(int_attempts, 0) = 0) or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) ) and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) order by int_company, id", conn2)
        query.Parameters.AddWithValue("@company", __global__externalSyncConfig.Company)
        rs2 = query.ExecuteReader
        Try
        Do While rs2.Read()
            id = rs2("id")
            int_attempts = rs2("int_attempts")
            Try
                syncStatus = False
                ' The attempt is counted before processing, so an entry that throws still moves
                ' along the retry schedule.
                query = New SqlCommand(IncrementSyncAttemptsSql(id), conn3)
                query.ExecuteNonQuery()
                ' id, int_attempts and the current rs2 row are module state, set just above before
                ' processEntryVisma runs.
                processEntryVisma()
                ' Runs only when processEntryVisma returned without throwing; str_synckey records
                ' the last entry handled.
                query = New SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = @id where id = @config", conn3)
                query.Parameters.AddWithValue("@id", id)
                query.Parameters.AddWithValue("@config", __global__externalSyncConfig.Id)
                query.ExecuteNonQuery()
            Catch ex As Exception
                ' The error is logged and the loop moves on to the next entry.
                Serilog.Log.Error(ex, ex.ToString)
            End Try
        Loop
        Finally
        ' The reader is closed even if a read fails, which frees conn2 for the next run.
        rs2.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Copies the invoice rows in the current rs2 entry's str_data into the ADK row table rRowData
    ''' and attaches that table to the supplier invoice head pData. It visits row indexes 0 through
    ''' rowcount inclusive and writes only rows whose int_insertspcs is "1". When it returns,
    ''' str_profit_centre and str_project hold the values from the last such row.
    ''' </summary>
    Public Sub handleRowsOnSupplierInvoice(pData As Integer, rowcount As Integer, ByRef str_debugdata As String, ByRef str_profit_centre As String, ByRef str_project As String, vismaVariant As String, str_currency_code As String, rRowData As Integer)

        If sync_debug = True Then Serilog.Log.Information("Creating rRowData")
        str_debugdata += vbNewLine

        Dim str_updateid As Object = rs2.Item("str_updateid")

        If sync_debug = True Then Serilog.Log.Information("Running AdkGetDataRow")

        For i = 0 To rowcount

            If nodeContent(rs2.Item("str_data"), "row[" & i & "]/int_insertspcs", "") = "1" Then

                Dim rRow As Integer
                ' The data row and the str_data row share index i.
                rRow = Api.AdkGetDataRow(rRowData, i)
                'Set the n:th new row into the datatable.
                Dim rowfields = getAllAdkFieldValues(rRow)
                Dim adkFieldText = Join(rowfields.Select(Function(r) $"{r.Key} = {r.Value}").ToArray(), ", ")
                Serilog.Log.Information($"Process this empty row:  {adkFieldText}")
                str_debugdata += vbNewLine

                ' Field 11 gets the account number; a missing node passes vbNullChar instead of an
                ' empty string.
                str_debugdata &= setAdkField(rRow, 9, 11, nodeContent(rs2.Item("str_data"), "row[" & i & "]/str_account_number", vbNullChar))

                str_profit_centre = nodeContent(rs2.Item("str_data"), "row[" & i & "]/str_profit_centre", "")
                ' Profit centre and project are written only when present, so the row keeps its
                ' own values otherwise.
                If str_profit_centre <> "" Then
                    str_debugdata &= setAdkField(rRow, 9, 12, str_profit_centre)
                End If

                str_project = nodeContent(rs2.Item("str_data"), "row[" & i & "]/str_project", "")
                If str_project <> "" Then
                    str_debugdata &= setAdkField(rRow, 9, 13, str_project)
                End If

                Dim invamount As Object = Nothing
                If vismaVariant = 2 Or vismaVariant = 1 Then
                    invamount = nodeContent(rs2.Item("str_data"), "row[" & i & "]/dec_amount", vbNullChar)
                Else
                    invamount = nodeContent(rs2.Item("str_data"), "row[" & i & "]/dec_amount", vbNullChar)
                End If

                ' For invoices of type K the amount is negated: a dec_amount of 250 is written as
                ' -250.
                If nodeContent(rs2.Item("str_data"), "str_type_of_invoice", vbNullChar) = "K" Then
                    invamount = -invamount
                End If
                ' With a currency code the amount goes to field 9 unless vismaVariant is 4; with
                ' no currency code, or with variant 4, it goes to field 10.
                If str_currency_code <> "" And vismaVariant <> 4 Then
                    str_debugdata &= setAdkField(rRow, 9, 9, invamount)
                Else
                    str_debugdata &= setAdkField(rRow, 9, 10, invamount)
                End If

            End If

        Next

        str_debugdata += "SUP_INV_HEAD_NROWS=" & rowcount & vbNewLine
        ' The head's row count (field 37) is set before the row table is attached in field 36.
        adkError = Api.AdkSetDouble(pData, 37, rowcount)
        If adkError.lRc <> 0 Then
            handleAdkError(adkError, Api.ADK_ERROR_TEXT_TYPE.elRc, "")
        End If

        If sync_debug = True Then Serilog.Log.Information("Running SetData")
        adkError = Api.AdkSetData(pData, 36, rRowData)

        If adkError.lRc <> 0 Then
            handleAdkError(adkError, Api.ADK_ERROR_TEXT_TYPE.elRc, "")
        End If

        Serilog.Log.Information("rRowData after adkSetData head_rows {rRowData}", rRowData)

        'Check what we have placed in there
        For i = 0 To rowcount - 1
            'Set the n:th new row into the datatable.
            Dim rRow As Integer
            ' This second pass only logs what rows 0 to rowcount - 1 hold after attaching; it
            ' changes nothing.
            rRow = Api.AdkGetDataRow(rRowData, i)
            Dim rowfields = getAllAdkFieldValues(rRow)
            Dim adkFieldText = Join(rowfields.Select(Function(r) $"{r.Key} = {r.Value}").ToArray(), ", ")
            Serilog.Log.Information($"Get row after NRows And _Rows:  {adkFieldText}")


        Next

    End Sub


    ''' <summary>
    ''' Makes the company at str_visma_path the open one and returns True when it is. Only one
    ''' company is open at a time, so a different path first closes the current one. A failed open
    ''' leaves open_visma_path empty, and the next call tries again.
    ''' </summary>
    Public Function openVismaPath(sync_visma_api_path, str_visma_path, str_visma_username, str_visma_password)

        Dim boolStrVisma

        'Is visma path already opened? in some cases all the companies are opened..
        boolStrVisma = (open_visma_path = str_visma_path)


        If Not boolStrVisma Then

            If open_visma_path <> "" Then

                Serilog.Log.Information("Closing company")
                open_visma_path = ""
                Api.AdkClose()
                Serilog.Log.Information("Company closed")

            End If

            ' companyopencounter only numbers the open attempts in the log.
            companyopencounter = companyopencounter + 1
            Serilog.Log.Information("Opening company #" & companyopencounter)
            Serilog.Log.Information("Company path: " & str_visma_path)

            Dim openError As Api.ADKERROR = Api.AdkOpen2(sync_visma_api_path, str_visma_path, str_visma_username, str_visma_password)

            If openError.lRc <> 0 Then
                handleAdkError(openError, Api.ADK_ERROR_TEXT_TYPE.elRc, "")
            Else
                open_visma_path = str_visma_path
                Serilog.Log.Information("Company opened")
            End If

        End If

        ' Recomputed so the result shows whether AdkOpen2 succeeded.
        boolStrVisma = (open_visma_path = str_visma_path)

        Return boolStrVisma

    End Function

    ''' <summary>
    ''' Reads every record of ADK data type 23 into a dictionary of account settings keyed by field
    ''' 0. The construction and service accounts are read only when buildservice is True and stay
    ''' unset otherwise. If AdkFirst fails the dictionary comes back empty, and a repeated key makes
    ''' Dictionary.Add throw.
    ''' </summary>
    Public Function getAllAccounts(buildservice As Boolean) As Dictionary(Of String, ArticleAccountingKind)

        Dim accountingDict = New Dictionary(Of String, ArticleAccountingKind)

        Dim pData As Integer = Api.AdkCreateData(23)

        adkError = Api.AdkFirst(pData)

        If adkError.lRc = 0 Then

            ' Iteration stops when AdkNext returns code 79.
            While adkError.lRc <> 79

                Dim accounting = New ArticleAccountingKind()

                accounting.Salesaccount = getAdkValue(pData, 2, False, False)
                If buildservice = True Then
                    accounting.ConstructionAccount = getAdkValue(pData, 12, False, False)
                    accounting.AccountService = getAdkValue(pData, 11, False, False)
                End If
                accounting.EuAccount = getAdkValue(pData, 4, False, False)
                accounting.EuvatAccount = getAdkValue(pData, 10, False, False)
                accounting.ExportAccount = getAdkValue(pData, 3, False, False)
                accounting.PurchaseAccount = getAdkValue(pData, 5, False, False)
                accounting.StockAccount = getAdkValue(pData, 6, False, False)
                accounting.VatCode = getAdkValue(pData, 9, False, False)
                Dim str_id As Object = getAdkValue(pData, 0, False, False)
                accountingDict.Add(str_id, accounting)

                adkError = Api.AdkNext(pData)

            End While
        Else
            Serilog.Log.Information("returning empty articleaccounting dictionary")
            Api.AdkDeleteStruct(pData)
            Return accountingDict
        End If

        Api.AdkDeleteStruct(pData)
        Return accountingDict

    End Function


    ''' <summary>
    ''' Reads only the first record of data type 58 and maps VAT codes to its fields, shifted by
    ''' one: code "1" takes field 0 and "4" takes field 3. Code "0" is always "0", and "norm" takes
    ''' field 4.
    ''' </summary>
    Public Function getAllVatPercent() As Dictionary(Of String, String)

        Dim vatpercent = New Dictionary(Of String, String)

        Dim pData As Integer = Api.AdkCreateData(58)

        adkError = Api.AdkFirst(pData)
        If adkError.lRc <> 0 Then handleAdkError(adkError, Api.ADK_ERROR_TEXT_TYPE.elRc, "")

        Dim vatcode_0 As Object = getAdkValue(pData, 0, False, False)
        Dim vatcode_1 As Object = getAdkValue(pData, 1, False, False)
        Dim vatcode_2 As Object = getAdkValue(pData, 2, False, False)
        Dim vatcode_3 As Object = getAdkValue(pData, 3, False, False)
        Dim vatcode_norm As Object = getAdkValue(pData, 4, False, False)

        vatpercent.Add("0", "0")
        vatpercent.Add("1", vatcode_0)
        vatpercent.Add("2", vatcode_1)
        vatpercent.Add("3", vatcode_2)
        vatpercent.Add("4", vatcode_3)
        vatpercent.Add("norm", vatcode_norm)

        Api.AdkDeleteStruct(pData)
        Return vatpercent

    End Function

    ''' <summary>
    ''' Reads every record of data type 83 into TaxReductionType objects keyed by Id, stopping on
    ''' code 79. With no declared return type, callers receive the dictionary as Object.
    ''' </summary>
    Public Function getAllTaxReductionsTypes()

        Dim taxReductionTypes = New Dictionary(Of String, TaxReductionType)

        Dim pData As Integer = Api.AdkCreateData(83)

        adkError = Api.AdkFirst(pData)
        If adkError.lRc <> 0 Then handleAdkError(adkError, Api.ADK_ERROR_TEXT_TYPE.elRc, "")

        While adkError.lRc <> 79

            Dim [type] = New TaxReductionType()
            With [type]
                .Id = getAdkValue(pData, 0, False, False)
                .Name = getAdkValue(pData, 1, False, False)
                .Type = getAdkValue(pData, 2, False, False)
                .SubType = getAdkValue(pData, 3, False, False)
                .Active = getAdkValue(pData, 4, False, False)
                .TaxName = getAdkValue(pData, 5, False, False)
            End With
            taxReductionTypes.Add([type].Id, [type])

            adkError = Api.AdkNext(pData)

        End While

        Api.AdkDeleteStruct(pData)
        Return taxReductionTypes

    End Function

End Module

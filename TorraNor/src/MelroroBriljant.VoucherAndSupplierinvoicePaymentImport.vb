' Copies bookkeeping data from a source read over an OLE DB connection into SQL Server tables for
' the configured company. Account postings go into imported_voucher, and fully paid rlf invoices
' go into imported_supplierinvoice_payment. Both routines share module-level state:
' externalSyncConfig supplies the company, id, Parameter1 and Parameter2; connBriljant is the
' source; conn2 receives the data; conn3 stamps time_sync. Each routine prepares the temp
' database, opens connBriljant, reads and writes, then closes connBriljant last. A status of 2
' first deletes the company's rows that lack int_nodelete, and every source row is then matched
' and updated, or inserted when nothing matched.
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.XML
Imports System.Data.SqlClient
Imports System.Management
Imports System.IO.Path
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Globalization.CultureInfo
Imports MelroroCommon
Imports System.Security.AccessControl
Imports Serilog, Log = Serilog.Log
Imports iTextSharp.text.pdf
Imports Melroro.Tools.Pdf
Imports ZalsaLio.Core.SharedKernel
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Integration
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.ServiceModel.Description


Partial Module MelroroBriljant

    ''' <summary>
    ''' Imports account postings into imported_voucher for this company. A full resync clears
    ''' the table first, except rows flagged int_nodelete. Each row is then updated in place or
    ''' inserted when no match exists. Any exception ends the whole import, but rows already written stay.
    ''' </summary>
    Private Sub ImportBriljantVoucher()
        Try
            ' The temp database step and opening connBriljant must come before any query below,
            ' since every reader runs on connBriljant.
            CreateTempDatabaseWhenRunningInGroup1(externalSyncConfig.Parameter1)
            OpenBriljantConnection(connBriljant, externalSyncConfig.Parameter1)
            ' Parameter2 holds a comma-separated list of four-character account numbers to skip,
            ' e.g. "3010,3020".
            Dim arrExclusions As String() = Split(externalSyncConfig.Parameter2, ",")
            If MelroroSyncHandler.int_status = 2 Then
                Log.Information("Resync")
                ' Rows flagged int_nodelete survive a resync and are updated in place below.
                ' All other rows are rebuilt by inserts.
                Dim comDel As New SqlCommand("delete from imported_voucher where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company, conn2)
                comDel.ExecuteNonQuery()
            End If
            Dim int_imported As Integer = 0
            Dim dictSelect As New Dictionary(Of String, String)
            ' Appending "0101" to the first year gives its January 1st in yyyyMMdd, e.g. 2020
            ' gives "20200101".
            Dim str_firstDate = system_first_year & "0101"
            Dim str_syncFromDate As String
            If MelroroSyncHandler.int_status = 2 Then
                str_syncFromDate = str_firstDate
            Else
                ' Normal syncs look back one year. Both values are eight-digit yyyyMMdd strings,
                ' so string comparison orders them as dates, e.g. "20230315" is kept over
                ' "20200101", while a look-back before the first year is raised to it.
                str_syncFromDate = DateTime.Now.AddYears(-1).ToString("yyyyMMdd")
                If (str_syncFromDate < str_firstDate) Then
                    str_syncFromDate = str_firstDate
                End If
            End If
            ' In SQL the ANDs bind first, so a row qualifies when its ver has no rlf or rkf row
            ' and vtyp is not 32, 33 or 41, or when vtyp is 14 or 11. The project and date filters
            ' then apply to all rows, and trdat must be strictly after the sync date, so that day
            ' itself is left out.
            dictSelect.Add("", "select trdat, text, rtr.bel as bel, rtr.kto as konto, proj, ver, rtr.lnr as lnr, null as invnr from rtr where (not exists (select top 1 * from rlf where rlf.fnr = rtr.ver) and not exists (select top 1 * from rkf where rkf.fnr = rtr.ver) and rtr.vtyp not in (32,33,41) or rtr.vtyp = 14 or rtr.vtyp = 11) and proj <> '0' and proj <> '' and rtr.trdat > " & str_syncFromDate & "")
            ' The "L" and "F" queries take only postings whose ver is an invoice number in rlf
            ' (vtyp 33) or rkf (vtyp 32), so invnr is never null for them.
            dictSelect.Add("L", "select trdat, text, rtr.bel as bel, rtr.kto as konto, proj, ver, rtr.lnr as lnr, rlf.fnr as invnr from rtr, rlf where rtr.vtyp = 33 and rlf.fnr = rtr.ver and proj <> '0' and proj <> '' and rtr.trdat > " & str_syncFromDate & " order by rlf.fnr asc, ver desc")
            dictSelect.Add("F", "select trdat, text, rtr.bel as bel, rtr.kto as konto, proj, ver, rtr.lnr as lnr, rkf.fnr as invnr from rtr, rkf where rtr.vtyp = 32 and  rkf.fnr = rtr.ver and proj <> '0' and proj <> '' and rtr.trdat > " & str_syncFromDate & " order by rkf.fnr asc, ver desc")
            ' Each query runs in turn on its own reader, which is closed before the next one
            ' opens.
            For Each kvSel As KeyValuePair(Of String, String) In dictSelect
                Dim drSupp As OleDb.OleDbDataReader = (New OleDb.OleDbCommand(kvSel.Value, connBriljant)).ExecuteReader
                Dim y2k As Integer = 0
                Dim str_Type As String = Nothing
                Do While drSupp.Read
                    Dim updatedRows As Integer = 0
                    ' Only the first four characters of konto are kept, and the exclusion list is
                    ' checked against this shortened value.
                    Dim str_account_number As String = Left(drSupp("konto").ToString, 4)
                    Dim int_company As String = externalSyncConfig.Company
                    Dim str_documentno As String
                    Dim int_date As String = drSupp("trdat")
                    Dim str_info As String = drSupp("text")
                    Dim dec_sum As String = drSupp("bel")
                    Dim proj As String = drSupp("proj")
                    Dim int_project0 As String = getProjectSegments(proj, 0)
                    Dim int_project1 As String = getProjectSegments(proj, 1)
                    Dim int_project2 As String = getProjectSegments(proj, 2)
                    Dim int_verification As String = drSupp("ver")
                    Dim int_row As String = drSupp("lnr")
                    ' General postings carry no document number; the text "null" marks this and
                    ' becomes SQL NULL in both the update and the insert.
                    If kvSel.Key = "" Then
                        str_documentno = "null"
                    Else
                        str_documentno = drSupp("ver")
                    End If
                    ' invnr is null only for the general query, so its rows get an empty type
                    ' while invoice rows get "L" or "F"; the type is part of the match key.
                    If IsDBNull(drSupp("invnr")) Then
                        str_Type = ""
                    Else
                        str_Type = kvSel.Key
                    End If

                    If Not arrExclusions.Contains(str_account_number) Then

                        ' trdat is expected as yyyyMMdd, e.g. "20240315" becomes "2024-03-15"; a
                        ' shorter value makes Substring throw, and the catch ends the import.
                        int_date = int_date.Substring(0, 4) & "-" & int_date.Substring(4, 2) & "-" & int_date.Substring(6, 2)

                        Dim updStr As String = ""
                        ' After a resync only the rows kept by int_nodelete are left to update.
                            Dim rel As String = "= @int_documentno"
                            ' A NULL document number never matches with "=", so "is null" is used
                            ' and no @int_documentno parameter is added.
                            If str_documentno = "null" Then rel = "is null"

                            ' A row is matched on document number, type, company, row number and
                            ' verification together. The update refreshes date, text, sum, account
                            ' and project segments and resets int_deleted to 0.
                            updStr = ("update imported_voucher set time_date = '" & Left(MelroroCommon.toSQLstr(int_date), 50) & "', str_info = '" & Left(MelroroCommon.toSQLstr(str_info), 500) & "', dec_sum = '" & MelroroCommon.toSQLdec(dec_sum) & "', " & "str_account_number = '" & Replace(str_account_number, "'", "''") & "', " & "int_project0 = '" & MelroroCommon.toSQLint(int_project0) & "', " & "int_project1 = '" & MelroroCommon.toSQLint(int_project1) & "', " & "int_project2 = '" & MelroroCommon.toSQLint(int_project2) & "', " & "str_project = '" & MelroroCommon.toSQLstr(getProjectString(int_project0, int_project1, int_project2)) & "', " & "str_yearid = '" & "" & "', " & "int_deleted = '" & "0" & "' " & "where int_documentno " & rel & " " & "and str_type = '" & Left(MelroroCommon.toSQLstr(str_Type), 60) & "' " & "and int_company = " & int_company & " " & "and int_row = @int_row " & "and int_verification = '" & MelroroCommon.toSQLdec(int_verification) & "' ")

                            Dim comUpd As New SqlCommand(updStr, conn2)
                            If str_documentno <> "null" Then comUpd.Parameters.AddWithValue("@int_documentno", str_documentno)
                            comUpd.Parameters.AddWithValue("@int_row", int_row)
                            updatedRows = comUpd.ExecuteNonQuery()
                        ' No existing row matched, so a new row is written.
                        If updatedRows = 0 Then
                            updStr = ("insert into imported_voucher (int_documentno, str_type, int_company, time_date, str_info, dec_sum, str_account_number, int_project0, int_project1, int_project2, str_project, str_yearid, int_deleted, int_verification, int_row) values (@int_documentno, '" & Left(MelroroCommon.toSQLstr(str_Type), 60) & "', " & int_company & ", '" & Left(MelroroCommon.toSQLstr(int_date), 50) & "', '" & Left(MelroroCommon.toSQLstr(str_info), 500) & "', '" & MelroroCommon.toSQLdec(dec_sum) & "', " & "'" & Replace(str_account_number, "'", "''") & "', " & MelroroCommon.toSQLint(int_project0) & ", " & MelroroCommon.toSQLint(int_project1) & ", " & MelroroCommon.toSQLint(int_project2) & ", " & "'" & MelroroCommon.toSQLstr(getProjectString(int_project0, int_project1, int_project2)) & "', " & "'', " & "'0', " & MelroroCommon.toSQLdec(int_verification) & ", @int_row)")

                            Dim comIns As New SqlCommand(updStr, conn2)
                            ' The insert always names @int_documentno, so the "null" marker is
                            ' passed as DBNull here.
                            comIns.Parameters.AddWithValue("@int_documentno", If(str_documentno = "null", CObj(DBNull.Value), CObj(str_documentno)))
                            comIns.Parameters.AddWithValue("@int_row", int_row)
                            updatedRows = comIns.ExecuteNonQuery()
                        End If

                        ' More than one updated row means the match key is not unique in
                        ' imported_voucher; this is only logged, because all matched rows have
                        ' already been changed.
                        If updatedRows > 1 Then
                            Log.Information("WARNING! externalSyncImportBriljantVoucher: updatedRows = " & updatedRows & " on " & updStr)
                        End If
                        y2k += 1
                        int_imported += 1
                        ' time_sync is stamped on conn3 after each written row rather than once at
                        ' the end, so a failure part way still leaves the time of the last write.
                        Dim sqlComUpd As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                        sqlComUpd.ExecuteNonQuery()
                    End If
                Loop
                drSupp.Close()
            Next
            CloseBriljantConnection(connBriljant)
        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller continues as if the import had
            ' finished.
            Log.Error(ex, "ERROR externalSyncImportBriljantVoucher: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Records fully paid rlf invoices as payments, keyed by company and invoice number fnr. Every
    ''' rlf row is read on each run with no date window, together with any rle rows joined on lnr.
    ''' Errors are logged and not rethrown, as in ImportBriljantVoucher.
    ''' </summary>
    Private Sub ImportBriljantSupplierinvoicePayment()
        Try
            CreateTempDatabaseWhenRunningInGroup1(externalSyncConfig.Parameter1)
            OpenBriljantConnection(connBriljant, externalSyncConfig.Parameter1)
            If MelroroSyncHandler.int_status = 2 Then
                Log.Information("Resync")
                ' Same resync rule as the voucher import: only rows without int_nodelete are
                ' removed.
                Dim comDel As New SqlCommand("delete from imported_supplierinvoice_payment where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company, conn2)
                comDel.ExecuteNonQuery()
            End If
            Dim int_affectedRows As Integer = 0
            Dim int_importedRows As Integer = 0
            ' Columns are read by name from the joined row. If several rle rows share an lnr, the
            ' same invoice appears several times, and each pass overwrites the same payment row,
            ' so the last one read wins.
            Dim drSupp As OleDb.OleDbDataReader = (New OleDb.OleDbCommand("select * from rlf left join rle on rlf.lnr = rle.lnr", connBriljant)).ExecuteReader
            Do While drSupp.Read
                Dim str_documentno As String = drSupp("fnr")
                ' A null bel or rest, such as from an rlf row with no matching rle, cannot convert
                ' to Decimal, so that row throws and the catch ends the import.
                Dim dec_sum As Decimal = drSupp("bel")
                Dim dec_rest As Decimal = drSupp("rest")
                Dim time_paymentdate As String = toSQLstr(drSupp("hdat"))
                ' Only an eight-character hdat is reshaped, e.g. "20240315" becomes "2024-03-15";
                ' any other length goes to SQL Server unchanged.
                If time_paymentdate.Length = 8 Then time_paymentdate = time_paymentdate.Substring(0, 4) & "-" & time_paymentdate.Substring(4, 2) & "-" & time_paymentdate.Substring(6, 2)
                If dec_rest = 0 Then
                    'Ingen rest kvar, detta är en betalning
                    Dim rowCount As Integer = 0
                    Dim sqlStr As String
                        ' The update runs first, matching on company and document number, so an
                        ' existing payment row takes the current sum and date.
                        sqlStr = "update imported_supplierinvoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_company = @int_company and int_documentno = @int_documentno"
                        Dim sqlComm As New SqlCommand(sqlStr, conn2)
                        sqlComm.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        sqlComm.Parameters.AddWithValue("@dec_sum", dec_sum)
                        sqlComm.Parameters.AddWithValue("@int_documentno", str_documentno)
                        sqlComm.Parameters.AddWithValue("@time_payment_date", time_paymentdate)
                        rowCount = sqlComm.ExecuteNonQuery()
                    ' Nothing matched, so the payment is new and is inserted with the same four
                    ' values.
                    If rowCount = 0 Then
                        sqlStr = "insert into imported_supplierinvoice_payment (int_company, dec_sum, int_documentno, time_payment_date) values (@int_company, @dec_sum, @int_documentno, @time_payment_date)"
                        sqlComm = New SqlCommand(sqlStr, conn2)
                        sqlComm.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        sqlComm.Parameters.AddWithValue("@dec_sum", dec_sum)
                        sqlComm.Parameters.AddWithValue("@int_documentno", str_documentno)
                        sqlComm.Parameters.AddWithValue("@time_payment_date", time_paymentdate)
                        rowCount = sqlComm.ExecuteNonQuery()
                    End If
                    ' Both counters rise together, once per recorded payment, and time_sync is
                    ' stamped on conn3 for each payment.
                    int_affectedRows += 1
                    Dim sqlCom3 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                    sqlCom3.ExecuteNonQuery()
                    int_importedRows += 1
                End If
            Loop
            drSupp.Close()
            ' connBriljant is closed only on the normal path, after the reader.
            CloseBriljantConnection(connBriljant)
        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantSupplierinvoicePayment: " & ex.Message)
        End Try
    End Sub
End Module

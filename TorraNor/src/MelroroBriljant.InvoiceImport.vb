' Imports Briljant customer invoices into the imported_invoice table, split into one row per
' project. An outer OleDb reader walks invoice headers from the Parameter1 source. For each
' invoice, connBriljant2 is reopened twice: first to total the project amounts from rtr in
' Parameter1, then to look for a cancellation marker in pfa in Parameter2. Each project total is
' then written through conn2 as an update, or as an insert if no row matched. The module-level
' state is int_status, the three connections and __global__externalSyncConfig, whose Company value
' scopes every imported_invoice statement.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO

Partial Module MelroroBriljant

    Private Sub ImportBriljantInvoice()

        Try

            ' Both sources are prepared before connBriljant opens on Parameter1, because the loop
            ' later reads from both.
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter2)

            OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)

            '-----------------------------------------------------------------------------------
            If int_status = 2 Then

                Serilog.Log.Information("Resync")

                ' A resync (int_status 2) clears this company's imported rows first. Rows whose
                ' int_nodelete is NULL count as 0 and are removed; only rows with a nonzero
                ' int_nodelete survive.
                Dim cmdRemove As SqlCommand =
                    New SqlCommand("delete from imported_invoice where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
                cmdRemove.ExecuteNonQuery
            End If
            '-----------------------------------------------------------------------------------

            Dim i As Integer = 0
            ' Both dates are yyyyMMdd strings, so the string comparison below orders them the same
            ' way as the dates.
            Dim sinceDate As String = system_first_year & "0101"
            Dim sinceDateAsString As String
            ' A resync reads back to the first day of system_first_year. Otherwise it reads the
            ' last year, but never before that floor.
            If int_status = 2 Then
                sinceDateAsString = sinceDate
            Else
                sinceDateAsString = DateTime.Now.AddYears(-1).ToString("yyyyMMdd")
                If sinceDateAsString < sinceDate Then
                    sinceDateAsString = sinceDate
                End If
            End If

            ' The date is appended unquoted, and the filter is a strict greater-than, so invoices
            ' dated exactly on the since date are not read. invincmoms is bel itself; invxmoms is
            ' bel minus moms.
            Dim str_sql_mysql_briljant As String = "select rkf.fnr as documentno, rkf.dat as invdate, rkf.knr as customerid, " &
                    "rku.knamn as customername, rkf.moms as invmoms, rkf.bel as invsum, rkf.bel as invincmoms, rkf.bel - rkf.moms as invxmoms, " &
                    "rkf.rest as invrest, rkf.hdat as timepaid " &
                    "from rkf left join rku on rkf.knr = rku.knr where rkf.dat > " & sinceDateAsString

            Dim PkCmdBriljant As OleDbCommand = New OleDbCommand(str_sql_mysql_briljant, connBriljant)
            Dim PkLstBriljant As OleDbDataReader = PkCmdBriljant.ExecuteReader

            Dim fieldCount = Enumerable.Range(0, PkLstBriljant.FieldCount).ToArray
            Dim fields As List(Of String) = fieldCount.Select(Of String)(Function(x) PkLstBriljant.GetName(x)).ToList

            Dim j As Integer = 0

            While PkLstBriljant.Read
                Dim int_documentno As String = toSQLint(PkLstBriljant("documentno")).ToString
                Dim time_invoicedate As String = toSQLstr(PkLstBriljant("invdate"))
                Dim int_customerno As String = toSQLstr(PkLstBriljant("customerid"))
                Dim int_customername As String = toSQLstr(PkLstBriljant("customername"))
                Dim dec_sum_ex_vat As Decimal = PkLstBriljant("invxmoms")
                Dim dec_invoice_rest As Decimal = PkLstBriljant("invrest")
                Dim dec_invoice_total As Decimal = PkLstBriljant("invincmoms")
                Dim str_invoicetype As String
                ' The invoice type comes from the sign of the ex-VAT amount: zero or positive
                ' gives "F" and negative gives "K".
                If dec_sum_ex_vat >= 0 Then
                    str_invoicetype = "F"
                Else
                    str_invoicetype = "K"
                End If
                Dim b_is_canceled As Integer = 0

                ' Turns YYYYMMDD into YYYY-MM-DD. A value shorter than eight characters throws
                ' here, which ends the whole import through the outer Catch.
                time_invoicedate = time_invoicedate.Substring(0, 4) & "-" & time_invoicedate.Substring(4, 2) & "-" & time_invoicedate.Substring(6, 2)

                'open a project connection
                OpenBriljantConnection(connBriljant2, __global__externalSyncConfig.Parameter1)

                ' Reads the rtr rows whose ver equals this invoice's document number, restricted
                ' to vtyp 32.
                Dim strSQL As String = "select * from rtr where vtyp = 32 and ver = " & int_documentno
                Dim pkCmd2Briljant As OleDbCommand = New OleDbCommand(strSQL, connBriljant2)
                Dim PkLst2Briljant As OleDbDataReader = pkCmd2Briljant.ExecuteReader

                Dim dicAllProjects As Dictionary(Of String, Dictionary(Of String, Double)) = New Dictionary(Of String, Dictionary(Of String, Double))

                Dim fieldCount2 = Enumerable.Range(0, PkLst2Briljant.FieldCount).ToArray
                Dim fields2 As List(Of String) = fieldCount2.Select(Of String)(Function(x) PkLst2Briljant.GetName(x)).ToList
                While PkLst2Briljant.Read

                    Dim values = fields2.Select(Function(x) {PkLst2Briljant(x)}).ToArray

                    Dim str_proj As String = toSQLstr(PkLst2Briljant("proj"))
                    ' Rows with project "0" or an empty project are skipped. An invoice with no
                    ' project rows therefore writes nothing to imported_invoice.
                    If Not (str_proj = "0" Or str_proj = "") Then

                        Dim varSUM = PkLst2Briljant("bel")
                        Dim varVAT = PkLst2Briljant("vbel")

                        If Not dicAllProjects.ContainsKey(str_proj) Then
                            ' Dots are turned into commas before Double.Parse, so parsing depends
                            ' on the current culture using a comma as its decimal separator. For
                            ' example, "12.50" becomes "12,50", which parses to 12.5.
                            dicAllProjects.Add(str_proj, New Dictionary(Of String, Double) From {{"sum", Double.Parse(Replace(varSUM, ".", ","))}, {"vat", Double.Parse(Replace(varVAT, ".", ","))}})
                        Else
                            Try
                                ' Repeated rows for the same project accumulate, so the dictionary
                                ' ends up with one sum and VAT total per distinct project string.
                                dicAllProjects(str_proj)("sum") += Double.Parse(Replace(varSUM, ".", ","))
                                dicAllProjects(str_proj)("vat") += Double.Parse(Replace(varVAT, ".", ","))
                            Catch ex As Exception
                                Throw New Exception("Summation error", ex)
                            End Try
                        End If

                    End If
                End While
                PkLst2Briljant.Close()
                PkLst2Briljant.Dispose()

                'Vilken db är det som heter makulerad? _Makulerade
                Dim targetDb As String
                ' The cancellation check runs against the Parameter2 database, not the one the rtr
                ' rows came from.
                targetDb = __global__externalSyncConfig.Parameter2
                OpenBriljantConnection(connBriljant2, targetDb)

                Dim PkLst3Briljant As OleDbDataReader = New OleDbCommand("select knamn from pfa where fnr = " & int_documentno, connBriljant2).ExecuteReader
                While PkLst3Briljant.Read
                    ' Any knamn that contains "makulerad", in any case, marks the invoice as
                    ' canceled. The first match is enough.
                    If CStr(PkLst3Briljant("knamn")).ToLower.Contains("makulerad") Then
                        b_is_canceled = 1
                        Exit While
                    End If
                End While
                CloseBriljantConnection(connBriljant2)
                PkLst3Briljant.Close()
                PkLst3Briljant.Dispose()

                For Each strProject As KeyValuePair(Of String, Dictionary(Of String, Double)) In dicAllProjects

                    Dim str_project As String = strProject.Key
                    ' The absolute value is taken so that the stored sign follows the invoice type
                    ' rather than the sign of the summed rows. A project total of -500 on an "F"
                    ' invoice is stored as 500; a total of 500 on a "K" invoice is stored as -500.
                    Dim dec_sum As Decimal = Math.Abs(strProject.Value("sum"))

                    'reverse
                    If str_invoicetype = "K" Then
                        dec_sum = dec_sum * -1
                    End If

                    ' Canceled invoices keep their row, but dec_sum is zeroed. dec_invoice_total
                    ' is still written unchanged.
                    If b_is_canceled = 1 Then
                        dec_sum = 0
                    End If

                    Dim updatedRows As Integer = 0
                    Dim strUpdateSQL As String

                    ' During a resync only the rows kept by int_nodelete are left to update.
                        strUpdateSQL = "update imported_invoice " _
                            & "set time_invoicedate = '" & Microsoft.VisualBasic.Left(toSQLstr(time_invoicedate), 20) & "', " _
                            & "str_customername = '" & Microsoft.VisualBasic.Left(toSQLstr(int_customername), 50) & "', " _
                            & "str_invoicetype = '" & Microsoft.VisualBasic.Left(toSQLstr(str_invoicetype), 10) & "', " _
                            & "dec_sum = '" & toSQLdec(dec_sum) & "', " _
                            & "int_canceled = '" & toSQLint(b_is_canceled) & "', " _
                            & "dec_invoice_total = '" & toSQLdec(dec_invoice_total) & "' " _
                            & "where int_documentno = '" & toSQLstr(int_documentno) & "' " _
                            & "and int_company = " & __global__externalSyncConfig.Company & " " _
                            & "and int_project0 = " & toSQLint(getProjectSegments(str_project, 0)) & " " _
                            & "and int_project1 = " & toSQLint(getProjectSegments(str_project, 1)) & " " _
                            & "and int_project2 = " & toSQLint(getProjectSegments(str_project, 2))
                        ' A row is matched on document number, company and the three project
                        ' segments. Strings are cut to the column widths used: 20 for the date, 50
                        ' for the name, 10 for the type.
                        updatedRows = New SqlCommand(strUpdateSQL, conn2).ExecuteNonQuery

                    ' Nothing matched, so this invoice and project is new and is inserted.
                    ' str_project is set only on insert; updates leave it as it was.
                    If updatedRows = 0 Then
                        strUpdateSQL = "insert into imported_invoice (int_documentno, int_company, time_invoicedate, " _
                                & "str_customername, str_invoicetype, dec_sum, dec_invoice_total, int_canceled, int_project0, int_project1, int_project2, str_project) " _
                                & "values ('" & toSQLstr(int_documentno) & "', " _
                                & "" & __global__externalSyncConfig.Company & ", " _
                                & "'" & Microsoft.VisualBasic.Left(toSQLstr(time_invoicedate), 20) & "', " _
                                & "'" & Microsoft.VisualBasic.Left(toSQLstr(int_customername), 50) & "', " _
                                & "'" & Microsoft.VisualBasic.Left(toSQLstr(str_invoicetype), 10) & "', " _
                                & "'" & toSQLdec(dec_sum) & "', " _
                                & "'" & toSQLdec(dec_invoice_total) & "', " _
                                & "'" & toSQLint(b_is_canceled) & "', " _
                                & toSQLint(getProjectSegments(str_project, 0)) & ", " _
                                & toSQLint(getProjectSegments(str_project, 1)) & ", " _
                                & toSQLint(getProjectSegments(str_project, 2)) & ", " _
                                & "'" & toSQLstr(str_project) & "'" _
                                & ")"
                        updatedRows = New SqlCommand(strUpdateSQL, conn2).ExecuteNonQuery
                    End If
                    ' More than one matched row means duplicate keys already exist. They were all
                    ' updated, and this only logs a warning.
                    If (updatedRows > 1) Then
                        Serilog.Log.Information("WARNING! externalSyncImportBriljantInvoice: updatedRows = " & updatedRows & " on " & strUpdateSQL)
                    End If
                Next

                i = i + 1

                ' The sync timestamp is advanced through conn3 after every invoice, so it still
                ' moves forward when a later invoice fails.
                Call New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery()

                j = j + 1

            End While

            PkLstBriljant.Close()

            CloseBriljantConnection(connBriljant)

        Catch ex As Exception

            ' Any failure aborts the remaining invoices. Rows already written through conn2 stay,
            ' since no transaction wraps them.
            Serilog.Log.Error(ex, "ERROR externalSyncImportBriljantInvoice: " & ex.Message)

        Finally

            ' Only the two OleDb connections are closed here. conn2 and conn3 are left open for
            ' other callers.
            If connBriljant2 IsNot Nothing AndAlso connBriljant2.State <> ConnectionState.Closed Then
                CloseBriljantConnection(connBriljant2)
            End If
            If connBriljant IsNot Nothing AndAlso connBriljant.State <> ConnectionState.Closed Then
                CloseBriljantConnection(connBriljant)
            End If

        End Try

    End Sub

End Module

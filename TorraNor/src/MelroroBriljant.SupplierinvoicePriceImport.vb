Imports System.Data.OleDb
Imports Serilog
Imports Data = System.Data
Imports System.IO.Compression
Imports ZalsaLio.ExternalSync.Agresso
Imports ZalsaLio.ExternalSync.DatabaseExport
Imports ZalsaLio.Services.TimbankService

Partial Module MelroroBriljant

    Private Sub ImportBriljantSupplierinvoice()
        Try
            ' Both calls take externalSyncConfig.Parameter1 and must run before any OleDb command
            ' below uses connBriljant.
            Call CreateTempDatabaseWhenRunningInGroup1(externalSyncConfig.Parameter1)
            Call OpenBriljantConnection(connBriljant, externalSyncConfig.Parameter1)

            Dim command As SqlClient.SqlCommand

            ' When int_status is 2 (resync), every imported_supplierinvoice row for this company
            ' is deleted first, except rows with int_nodelete set. The loop then rebuilds the
            ' table from the full date range, and any kept rows are matched by the update instead
            ' of being inserted again.
            If int_status = 2 Then
                Log.Information("Resync")
                command = New SqlClient.SqlCommand("delete from imported_supplierinvoice where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company, conn2)
                command.ExecuteNonQuery()
            End If

            Dim updateRows As Integer
            Dim i As Integer = 0
            Dim dat As String
            ' Earliest date ever imported: the first day of system_first_year, as a yyyyMMdd
            ' string.
            Dim sqlDat As String = system_first_year & "0101"
            Dim datestamp As DateTime
            Dim sqlMain As String
            Dim sqlSub As String
            Dim newRows As Integer
            Dim sql As String
            Dim rdr As OleDbDataReader

            ' A normal run looks back one year from now, but never earlier than sqlDat; a resync
            ' always starts at sqlDat. Both values are fixed-width yyyyMMdd strings, so comparing
            ' them as strings orders them the same way as the dates they encode.
            If int_status <> 2 Then
                datestamp = DateTime.Now
                datestamp = datestamp.AddYears(-1)
                dat = datestamp.ToString("yyyyMMdd")

                If dat < sqlDat Then dat = sqlDat
            Else
                dat = sqlDat
            End If

            ' Only invoices dated strictly after dat are read. Because the join to rle on lnr is a
            ' left join, an invoice with no matching rle row still comes through, with nulls in
            ' the rle columns.
            sql = "select * from rlf left join rle on rlf.lnr = rle.lnr where rlf.dat > " & dat
            rdr = New Data.OleDb.OleDbCommand(sql, connBriljant).ExecuteReader

            Dim columns = Enumerable.Range(0, rdr.FieldCount).ToArray.Select(Function(ordinal) rdr.GetName(ordinal)).ToList

            Dim cnt As Integer = 0
            Dim documentno As String
            Dim supplierinvoicedate As String
            Dim suppliername As String
            Dim invsum As Decimal
            Dim invxmoms As Decimal
            Dim invrest As Decimal
            Dim invtype As String
            Dim invno As String
            Dim projno As String = ""
            Dim invtotal As Decimal

            ' Each source row is one supplier invoice. Its fields are read into the locals below,
            ' and projno is reset so that a project found for the previous invoice cannot carry
            ' over.
            While rdr.Read()
                updateRows = 0
                documentno = rdr("fnr")
                supplierinvoicedate = rdr("dat")
                suppliername = If(IsDBNull(rdr("namn")), "", rdr("namn"))
                invsum = rdr("bel")
                invxmoms = rdr("moms")
                invrest = rdr("rest")
                ' A negative bel marks a credit note: an invsum of -200 gives type K, and 1000
                ' gives F. invtotal adds moms to bel, so bel 1000 with moms 250 gives 1250.
                invtype = If(invsum < 0, "K", "F")
                invno = rdr("rlf.ref")
                projno = ""
                invtotal = invsum + invxmoms

                ' An eight-character yyyyMMdd value is rewritten as yyyy-MM-dd before it is
                ' stored; a value of any other length is stored as read.
                If supplierinvoicedate.Length = 8 Then
                    supplierinvoicedate = supplierinvoicedate.Substring(0, 4) & "-" & supplierinvoicedate.Substring(4, 2) & "-" & supplierinvoicedate.Substring(6, 2)
                End If

                ' The main reader still holds connBriljant, so the voucher lookup runs on
                ' connBriljant2, which is opened and closed again for every invoice.
                Call OpenBriljantConnection(connBriljant2, externalSyncConfig.Parameter1)
                ' Looks up voucher rows of type 33 whose ver equals the invoice's document number.
                ' OleDb binds ? parameters by position, so the name @ver plays no part in
                ' matching.
                Dim command2 As Data.OleDb.OleDbCommand = New Data.OleDb.OleDbCommand("select * from rtr where vtyp = 33 and ver = ?", connBriljant2)
                command2.Parameters.AddWithValue("@ver", documentno)
                Dim rdr2 As OleDbDataReader
                rdr2 = command2.ExecuteReader

                ' projno ends up as the last proj value among the voucher rows that is neither
                ' empty nor "0". If no row qualifies, it stays "" and the invoice is skipped
                ' below.
                While rdr2.Read()
                    If rdr2("proj") <> "" And rdr2("proj") <> "0" Then
                        projno = rdr2("proj")
                    End If
                End While

                Call CloseBriljantConnection(connBriljant2)

                ' Only invoices tied to a project are written. The update matches on document
                ' number, company and the three values getProjectSegments returns for indexes 0, 1
                ' and 2. If an invoice's project changes in the source, no stored row matches and
                ' a new row is inserted beside the old one.
                If Not (projno.Trim = "" Or projno.Trim = "0") Then
                    If invrest <> 0 Then

                    End If
                    sqlMain = ""
                        ' Every value passes through toSQLstr or toSQLdec and is cut with Left to
                        ' the same widths as in the insert: 20 for the date, 50 for names and
                        ' numbers, and 10 for the type.
                        sqlMain = "update imported_supplierinvoice set " _
                            & "time_supplierinvoicedate = '" & Left(toSQLstr(supplierinvoicedate), 20) & "', " _
                            & "str_suppliername = '" & Left(toSQLstr(suppliername), 50) & "', " _
                            & "str_supplierinvoicetype = '" & Left(toSQLstr(invtype), 10) & "', " _
                            & "dec_sum = '" & toSQLdec(invsum) & "', " _
                            & "str_supplierinvoiceno = '" & Left(toSQLstr(invno), 50) & "', " _
                            & "dec_invoice_total = '" & toSQLdec(invtotal) & "' " _
                            & "where int_documentno = '" & Left(toSQLstr(documentno), 50) & "' " _
                            & "and int_company = " & externalSyncConfig.Company & " " _
                            & "and int_project0 = " & toSQLint(getProjectSegments(projno, 0)) & " " _
                            & "and int_project1 = " & toSQLint(getProjectSegments(projno, 1)) & " " _
                            & "and int_project2 = " & toSQLint(getProjectSegments(projno, 2))

                        command = New SqlClient.SqlCommand(sqlMain, conn2)
                        updateRows = command.ExecuteNonQuery

                    ' No row matched, so the invoice is new. The insert also stores the full
                    ' project string in str_project, a column the update never changes.
                    If updateRows = 0 Then
                        sqlMain = "insert into imported_supplierinvoice " _
                            & "(int_project0, " _
                            & "int_project1, " _
                            & "int_project2, " _
                            & "str_project, " _
                            & "int_documentno, " _
                            & "int_company, " _
                            & "time_supplierinvoicedate, " _
                            & "str_suppliername, " _
                            & "str_supplierinvoicetype, " _
                            & "dec_sum, " _
                            & "dec_invoice_total, " _
                            & "str_supplierinvoiceno" _
                            & ") values (" _
                            & "" & toSQLint(getProjectSegments(projno, 0)) & ", " _
                            & "" & toSQLint(getProjectSegments(projno, 1)) & ", " _
                            & "" & toSQLint(getProjectSegments(projno, 2)) & ", " _
                            & "'" & toSQLstr(projno) & "', " _
                            & "'" & Left(toSQLstr(documentno), 50) & "', " _
                            & "" & externalSyncConfig.Company & ", " _
                            & "'" & Left(toSQLstr(supplierinvoicedate), 20) & "', " _
                            & "'" & Left(toSQLstr(suppliername), 50) & "', " _
                            & "'" & Left(toSQLstr(invtype), 10) & "', " _
                            & "'" & toSQLdec(invsum) & "', " _
                            & "'" & toSQLdec(invtotal) & "', " _
                            & "'" & Left(toSQLstr(invno), 50) & "'" _
                            & ")"
                        command = New SqlClient.SqlCommand(sqlMain, conn2)
                        updateRows = command.ExecuteNonQuery
                    End If

                    ' Security
                    If updateRows > 1 Then
                        ' This is logged, not thrown. More than one affected row means the key
                        ' columns matched several stored rows, and all of them were changed.
                        Log.Information("WARNING! externalSyncImportBriljantSupplierinvoice: updatedRows = " & updateRows & " on " & sqlMain)
                    End If

                    i = i + 1
                    If i Mod 100 = 0 Then
                    End If

                    cnt = cnt + 1

                    ' After each written invoice, time_sync in this job's external_sync_config row
                    ' is set to the database server's current time. This goes through conn3, not
                    ' conn2.
                    sqlSub = "update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id
                    command = New SqlClient.SqlCommand(sqlSub, conn3)
                    newRows = command.ExecuteNonQuery

                End If
            End While
            ' The reader is closed before connBriljant is closed. Nothing wraps the loop in a
            ' transaction, so each invoice is committed as it is written.
            rdr.Close()

            Call CloseBriljantConnection(connBriljant)

        Catch ex As Exception
            ' The error is logged and not rethrown. Invoices written before the failure stay in
            ' imported_supplierinvoice.
            Call CloseBriljantConnection(connBriljant)
            Log.Error(ex, "ERROR externalSyncImportBriljantSupplierinvoice: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Copies price-list headers (rna rows with kod 66) into imported_pricelist for this company.
    ''' Each header is keyed by str_no, the row's id, and is updated in place or inserted when
    ''' missing.
    ''' </summary>
    Private Sub ImportBriljantPricelist()
        Try
            Call CreateTempDatabaseWhenRunningInGroup1(externalSyncConfig.Parameter1)
            Call OpenBriljantConnection(connBriljant, externalSyncConfig.Parameter1)

            Dim command As SqlClient.SqlCommand
            Dim rdr As OleDbDataReader

            ' Same resync purge as the supplier invoice import, applied to imported_pricelist;
            ' rows flagged int_nodelete are kept.
            If int_status = 2 Then
                Log.Information("Resync")
                command = New SqlClient.SqlCommand("delete from imported_pricelist where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company, conn2)
                command.ExecuteNonQuery()
            End If

            rdr = New Data.OleDb.OleDbCommand("select * from rna where kod = 66", connBriljant).ExecuteReader

            Dim updateRows As Integer
            Dim pid As Object
            Dim pdesc As Object
            Dim sqlMain As String = ""

            While rdr.Read()
                pid = rdr("id")
                pdesc = rdr("namn")
                updateRows = 0

                    ' Matches a stored list by its number and company. All values go in as named
                    ' SqlClient parameters, so none needs quoting in the SQL text.
                    sqlMain = "update imported_pricelist set " _
                        & "str_name = @str_name " _
                        & "where str_no = @str_no " _
                        & "and int_company = @int_company"

                    command = New SqlClient.SqlCommand(sqlMain, conn2)
                    ' str_name joins id and namn: id 5 with namn Retail gives "5 - Retail". The
                    ' same text is used again in the insert.
                    command.Parameters.AddWithValue("@str_name", CStr(pid & " - " & pdesc))
                    command.Parameters.AddWithValue("@str_no", Convert.ToString(pid))
                    command.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                    updateRows = command.ExecuteNonQuery

                ' Zero matched rows means the list is new for this company, so it is inserted with
                ' the same three values.
                If updateRows = 0 Then
                    sqlMain = "insert into imported_pricelist " _
                        & "(str_no, " _
                        & "str_name, " _
                        & "int_company" _
                        & ") values (" _
                        & "@str_no, " _
                        & "@str_name, " _
                        & "@int_company)"
                    command = New SqlClient.SqlCommand(sqlMain, conn2)
                    command.Parameters.AddWithValue("@str_no", Convert.ToString(pid))
                    command.Parameters.AddWithValue("@str_name", CStr(pid & " - " & pdesc))
                    command.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                    updateRows = command.ExecuteNonQuery
                End If

                ' Security
                If updateRows > 1 Then
                    ' More than one affected row means str_no and int_company matched several
                    ' stored lists. All of them were renamed.
                    Log.Information("WARNING! externalSyncImportBriljantPricelist: updatedRows = " & updateRows & " on " & sqlMain)
                End If

            End While

            Call CloseBriljantConnection(connBriljant)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so lists already written remain.
            Log.Error(ex, "ERROR externalSyncImportBriljantPricelist: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one price for every pairing of article and price list into imported_price. Where a
    ''' list has no price of its own for an article, the article's default price is used.
    ''' </summary>
    Private Sub ImportBriljantPrice()
        Try
            Call CreateTempDatabaseWhenRunningInGroup1(externalSyncConfig.Parameter1)
            Call OpenBriljantConnection(connBriljant, externalSyncConfig.Parameter1)

            Dim command As SqlClient.SqlCommand
            Dim rdr As OleDbDataReader

            ' Resync purge for imported_price, keeping rows flagged int_nodelete.
            If int_status = 2 Then
                Log.Information("Resync")
                command = New SqlClient.SqlCommand("delete from imported_price where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company, conn2)
                command.ExecuteNonQuery()
            End If

            ' Fetch all pricelists
            Dim command3 As Data.OleDb.OleDbCommand = New Data.OleDb.OleDbCommand("select distinct plnr from fpl", connBriljant)
            Dim rdr3 As OleDbDataReader
            rdr3 = command3.ExecuteReader
            Dim pricelists As List(Of String) = New List(Of String) From {"1"} ' Default list, not part of fpl

            ' pricelists ends up holding "1" followed by every distinct plnr found in fpl. The
            ' price rows below come from the SQL query, which builds its own set of list numbers.
            While rdr3.Read()
                pricelists.Add(rdr3("plnr"))
            End While
            rdr3.Close()

            ' Fetch default price if no pricelist price exists
            Dim sql As String = "select article.anr as articleNumber, article.pris1 as defaultPrice, fpl.pris as pricelistPrice, article.plnr as pricelist from
 (select far.anr, far.pris1, pricelists.plnr from far, (select distinct plnr from fpl union select 1 from far) as pricelists) as article
left join fpl on article.anr = fpl.anr and article.plnr = fpl.plnr
order by article.anr, article.plnr"
            ' The query pairs every far article with every list number (each distinct fpl.plnr
            ' plus 1) and left-joins fpl, giving one row per pairing. fpl.pris is null where that
            ' list has no price for that article. Rows arrive ordered by article, then list.
            rdr = New Data.OleDb.OleDbCommand(sql, connBriljant).ExecuteReader

            Dim pricelistPrice
            Dim anr
            Dim pricelist
            Dim updateRows As Integer
            Dim sqlMain As String = ""

            While rdr.Read()
                ' A null list price falls back to pris1. For article 100 with pris1 50 and a
                ' list-2 price of 45, list 2 gets 45, while list 1 and any list without an fpl row
                ' for 100 get 50.
                pricelistPrice = toSQLdec(IIf(IsDBNull(rdr("pricelistPrice")), rdr("defaultPrice"), rdr("pricelistPrice")))
                ' The article number is converted to Int32 before becoming text, so a numeric
                ' 100.0 is stored as 100 and matches the same str_no on later runs.
                anr = Left(toSQLstr(Convert.ToInt32(rdr("articleNumber"))), 50)
                pricelist = rdr("pricelist")
                updateRows = 0

                    ' A stored price is identified by list number, article number and company
                    ' together.
                    sqlMain = "update imported_price set " _
                         & "dec_price = @dec_price " _
                         & "where str_pricelist = @str_pricelist " _
                         & "and str_no = @str_no " _
                         & "and int_company = @int_company"

                    command = New SqlClient.SqlCommand(sqlMain, conn2)
                    command.Parameters.AddWithValue("@dec_price", pricelistPrice)
                    command.Parameters.AddWithValue("@str_pricelist", Convert.ToString(pricelist))
                    command.Parameters.AddWithValue("@str_no", anr)
                    command.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                    updateRows = command.ExecuteNonQuery

                    ' The multi-row check runs right after the update, so it never sees the count
                    ' returned by the insert.
                    If updateRows > 1 Then
                        Log.Information("WARNING! externalSyncImportBriljantPrice: updatedRows = " & updateRows & " on " & sqlMain)
                    End If

                ' No stored price matched, so one is inserted for this list and article.
                If updateRows = 0 Then
                    sqlMain = "insert into imported_price " _
                             & "(str_pricelist, " _
                             & "str_no, " _
                             & "dec_price, " _
                             & "int_company" _
                             & ") values (" _
                             & "@str_pricelist, " _
                             & "@str_no, " _
                             & "@dec_price, " _
                             & "@int_company)"

                    command = New SqlClient.SqlCommand(sqlMain, conn2)
                    command.Parameters.AddWithValue("@str_pricelist", Convert.ToString(pricelist))
                    command.Parameters.AddWithValue("@str_no", anr)
                    command.Parameters.AddWithValue("@dec_price", pricelistPrice)
                    command.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                    updateRows = command.ExecuteNonQuery
                End If
            End While
            rdr.Close()

            Call CloseBriljantConnection(connBriljant)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so prices written before the failure remain.
            Log.Error(ex, "ERROR externalSyncImportBriljantPrice: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Imports fully paid customer invoices (rkf rows with rest 0) into imported_invoice_payment.
    ''' For each document number it stores the amount net of VAT and the payment date, updating an
    ''' existing row or inserting a new one.
    ''' </summary>
    Private Sub ImportBriljantInvoicePayment()
        Try
            Call CreateTempDatabaseWhenRunningInGroup1(externalSyncConfig.Parameter1)
            Call OpenBriljantConnection(connBriljant, externalSyncConfig.Parameter1)

            Dim command As SqlClient.SqlCommand
            Dim rdr As OleDbDataReader

            ' Resync purge for imported_invoice_payment, keeping rows flagged int_nodelete.
            If int_status = 2 Then
                Log.Information("Resync")

                command = New SqlClient.SqlCommand("delete from imported_invoice_payment where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company, conn2)
                command.ExecuteNonQuery()
            End If

            Dim i As Integer = 0
            Dim cntUpdate As Integer = 0

            ' invxmoms is worked out in the query as bel minus moms, so bel 1250 with moms 250
            ' gives 1000. The where clause limits the rows to invoices with no remaining amount.
            Dim sql As String = "select " _
                & "rkf.fnr as documentno, " _
                & "rkf.dat as invdate, " _
                & "rkf.knr as customerid, " _
                & "rku.knamn as customername, " _
                & "rkf.moms as invmoms, " _
                & "rkf.bel as invsum, " _
                & "rkf.bel - rkf.moms as invxmoms, " _
                & "rkf.rest as invrest, " _
                & "rkf.hdat as timepaid " _
                & "from rkf " _
                & "left join rku on rkf.knr = rku.knr " _
                & "where rkf.rest = 0"

            rdr = New Data.OleDb.OleDbCommand(sql, connBriljant).ExecuteReader

            ' Declare columns
            Dim documentno As String
            Dim invxmoms As Decimal
            Dim invrest As Decimal
            Dim timepaid As String

            While rdr.Read()
                ' The document number passes through toSQLint before becoming text, and that text
                ' is what gets compared with int_documentno.
                documentno = toSQLint(rdr("documentno")).ToString
                invxmoms = rdr("invxmoms")
                timepaid = toSQLstr(rdr("timepaid"))
                invrest = rdr("invrest")

                ' With eight or more characters, only the first eight are kept and reformatted as
                ' yyyy-MM-dd, and anything after them is dropped. Shorter values are stored as
                ' read.
                If timepaid.Length >= 8 Then
                    timepaid = timepaid.Substring(0, 4) & "-" & timepaid.Substring(4, 2) & "-" & timepaid.Substring(6, 2)
                End If

                ' ONLY PAID INVOICES
                If invrest = 0 Then
                    ' Rows reaching this point already have rest 0 because of the query filter;
                    ' the check repeats that condition on the value read.
                    Dim updatedRows As Integer = 0
                    Dim sqlMain As String

                        ' The update is keyed only on company and document number, so each
                        ' document keeps a single payment row holding the latest amount and date.
                        sqlMain _
                        = "update imported_invoice_payment set " _
                        & "dec_sum = @dec_sum, " _
                        & "time_payment_date = @time_payment_date " _
                        & "where int_company = @int_company and int_documentno = @int_documentno"

                        Dim sqlCommand = New SqlClient.SqlCommand(sqlMain, conn2)
                        sqlCommand.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        sqlCommand.Parameters.AddWithValue("@dec_sum", invxmoms)
                        sqlCommand.Parameters.AddWithValue("@int_documentno", documentno)
                        sqlCommand.Parameters.AddWithValue("@time_payment_date", timepaid)
                        updatedRows = sqlCommand.ExecuteNonQuery()

                    ' Nothing matched, so the payment is inserted with the same four parameter
                    ' values.
                    If updatedRows = 0 Then
                        sqlMain _
                        = "insert into imported_invoice_payment (" _
                        & "int_company, " _
                        & "dec_sum, " _
                        & "int_documentno, " _
                        & "time_payment_date" _
                        & ") values (" _
                        & "@int_company, " _
                        & "@dec_sum, " _
                        & "@int_documentno, " _
                        & "@time_payment_date" _
                        & ")"

                        sqlCommand = New SqlClient.SqlCommand(sqlMain, conn2)
                        sqlCommand.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        sqlCommand.Parameters.AddWithValue("@dec_sum", invxmoms)
                        sqlCommand.Parameters.AddWithValue("@int_documentno", documentno)
                        sqlCommand.Parameters.AddWithValue("@time_payment_date", timepaid)
                        updatedRows = sqlCommand.ExecuteNonQuery()
                    End If

                    i = i + 1

                    ' After each written payment, the job's time_sync is stamped with the server
                    ' time through conn3.
                    command = New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                    command.ExecuteNonQuery()

                    cntUpdate = cntUpdate + 1
                End If
            End While

            rdr.Close()
            Call CloseBriljantConnection(connBriljant)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so payments written before the failure remain.
            Log.Error(ex, "ERROR externalSyncImportBriljantInvoicePayment: " & ex.Message)
        End Try

    End Sub

End Module

Imports System.Runtime.InteropServices
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports ZalsaLio.Container
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices
Imports ExternalSyncObject = ZalsaLio.Core.Types.Enums.ExternalSyncObjectType
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Partial Module MelroroBL

    ''' <summary>
    ''' Runs one import or export step for the current __global__externalSyncConfig, chosen by its
    ''' ResourceType. Import branches follow one pattern. Each opens connbl from Parameter1 and
    ''' clears the company's imported rows when int_status is 2. It reads the source table, and for
    ''' each row it runs an UPDATE keyed on the source id and company on conn2. It inserts when that
    ''' update touched no rows, then stamps time_sync on conn3. Each branch has its own Try, so an
    ''' exception is logged and the Sub returns normally; rows written before the failure stay
    ''' written.
    ''' </summary>
    Public Sub syncHandlerBL()
        ' accessType selects dialect details further down: the form of the date literal in the
        ' invoice, supplier invoice and voucher queries, and the name under which the order number
        ' column is read.
        Dim accessType As String = "Access"
        ' Concatenating with an empty string turns a Nothing Parameter1 into "" so Contains does
        ' not throw; the match is case-sensitive, so only the exact text SQLOLEDB switches to the
        ' SQL form.
        If (__global__externalSyncConfig.Parameter1 & "").Contains("SQLOLEDB") Then
            accessType = "SQL"
        End If
        Select Case __global__externalSyncConfig.ResourceType
            Case ExternalSyncType.ImportBLArticle ' Articles
                Try
                    ' Parameter1 is handed to openblconnection for the source side; every import
                    ' branch reads its source rows through connbl and closes it at the end of its
                    ' Try.
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    ' When int_status is 2 the company's rows are deleted before reading, except
                    ' rows with int_nodelete set. Those survive and are updated in place by the
                    ' loop when the source still has their key.
                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_article where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim count_articles As Integer = 0
                    ' The Prod reader stays open on connbl for the whole loop, so every write in
                    ' the loop goes to conn2 or conn3 and none to connbl.
                    Dim rsBL As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Prod", connbl).ExecuteReader
                    Do While rsBL.Read
                        Dim int_return as Integer = 0
                            ' ProdNr is cut to 16 characters in both this update and the insert
                            ' below, so both statements use the same key. Two source numbers that
                            ' share their first 16 characters end up on one row, and the one read
                            ' later wins.
                            int_return = new SqlClient.SqlCommand("update imported_article set dec_pricebuy = '" & toSQLdec(rsbl.item("InPris")) & "', " & _
                                            "str_name = '" & Left(toSQLstr(rsbl.item("Beskr")),50)  & "' " & _
                                            "where str_no = '" & Left(toSQLstr(rsbl.item("ProdNr")), 16) & "' " & _
                                            "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        ' ExecuteNonQuery returns the number of rows the update changed; zero
                        ' means no row exists for this key and company, so the row is inserted. A
                        ' key repeated in the source is inserted once and then updated by its
                        ' later occurrences.
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_article (str_no, dec_pricebuy, str_name, int_company) values ('" & Left(toSQLstr(rsbl.item("ProdNr")), 16) & "', '" & _
                                            toSQLdec(rsbl.item("InPris")) & "', " & _
                                            "'" & Left(toSQLstr(rsbl.item("Beskr")), 50) & "', " & _
                                            __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If
                        count_articles = count_articles + 1
                        ' time_sync is stamped after every row rather than once at the end, so it
                        ' moves forward while a long import is still running; the stamp goes
                        ' through conn3, separate from the data writes on conn2.
                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLArticle: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLCustomer ' Customers
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_customer where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_customers As Integer = 0
                    ' Only customers with Passiv = 0 are read; customers switched to passive in
                    ' the source are neither updated nor removed here unless a full reload deletes
                    ' them first.
                    Dim rsBL1 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Kund where Passiv = 0", connbl).ExecuteReader
                    Do While rsBL1.Read
                        Dim int_return as Integer = 0
                            ' The customer key is Id cut to 50 characters plus the company. Every
                            ' text field is cut with Left to the same length in the update and the
                            ' insert, so both statements store identical values.
                            ' str_invoice_address2, str_discount_agreement and int_buildservice
                            ' are always written as empty or 0.
                            int_return = new SqlClient.SqlCommand("update imported_customer set " & _
                                                            "str_corporateno = '" & Left(toSQLstr(rsbl1.Item("Orgnr")),15)  & "', " & _
                                                            "str_assigner = '" & Left(toSQLstr(rsbl1.Item("Name")),50)  & "', " & _
                                                            "str_invoice_name = '" & Left(toSQLstr(rsbl1.Item("YourRef")),100)  & "', " & _
                                                            "str_invoice_address1 = '" & Left(toSQLstr(rsbl1.Item("Box")),50)  & "', " & _
                                                            "str_invoice_address2 = '', " & _
                                                            "str_invoice_postcode = '" & Left(toSQLstr(rsbl1.Item("Zip")),20)  & "', " & _
                                                            "str_invoice_city = '" & Left(toSQLstr(rsbl1.Item("City")),50)  & "', " & _
                                                            "str_invoice_phone = '" & Left(toSQLstr(rsbl1.Item("Telephone")),50)  & "', " & _
                                                            "str_pricelist = '" & Left(toSQLstr(rsbl1.Item("Prislista")),50)  & "', " & _
                                                            "str_invoice_mobile = '" & Left(toSQLstr(rsbl1.Item("Mobil")),50)  & "', " & _
                                                            "str_invoice_fax = '" & Left(toSQLstr(rsbl1.Item("Telefax")),50)  & "', " & _
                                                            "str_invoice_email = '" & Left(toSQLstr(rsbl1.Item("Email")),80)  & "', " & _
                                                            "int_buildservice = '0', " & _
                                                            "str_discount_agreement = '', " & _
                                                            "str_paycond = '" & Left(toSQLstr(rsbl1.Item("BetVillkor")),50)  & "' " & _
                                                            "where str_no = '" & Left(toSQLstr(rsbl1.Item("Id")),50) & "' " & _
                                                            "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        ' No customer row for this Id and company exists, so one is inserted with
                        ' the same fields and lengths as the update.
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_customer " & _
                                            "(int_company, str_no, str_corporateno, str_assigner, " & _
                                            "str_invoice_name, str_invoice_address1, str_invoice_address2, " & _
                                            "str_invoice_postcode, str_invoice_city, str_invoice_phone, " & _
                                            "str_pricelist, str_invoice_mobile, str_invoice_fax, " & _
                                            "str_invoice_email, int_buildservice, str_discount_agreement, " & _
                                            "str_paycond ) values (" & _
                                            __global__externalSyncConfig.Company & ", " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Id")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Orgnr")), 15) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Name")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("YourRef")), 100) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Box")), 50) & "', " & _
                                            "'', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Zip")), 20) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("City")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Telephone")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Prislista")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Mobil")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Telefax")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("Email")), 80) & "', " & _
                                            "'0', " & _
                                            "'', " & _
                                            "'" & Left(toSQLstr(rsbl1.Item("BetVillkor")), 50) & "')", conn2).ExecuteNonQuery
                        End If

                        int_customers = int_customers + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL1.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLCustomer: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLInvoice ' Invoice
                Try
                    ' Invoices need two source connections: the invoice reader stays open on
                    ' connbl while each invoice's order lines are read on connbl2.
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)
                    ' connbl2 is closed and set to Nothing before reopening, so each run starts
                    ' with a fresh connection opened from the same Parameter1.
                    Call closeblconnection(connbl2)
                    connbl2 = Nothing
                    Call openblconnection(connbl2, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_invoice where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_invoices As Integer = 0
                    Dim rsBL As OleDb.OleDbDataReader = Nothing
                    Dim sqlstring As String = ""
                    ' Without int_status 2, only invoices dated from one year before today onward
                    ' are read. With it, a fixed early date is used, so all history is loaded
                    ' after the delete above. The Access form places the date between # marks, in
                    ' the text the current culture produces for a Date.
                    If accessType = "Access" Then
                        sqlstring = "select *, " & _
                                                            "KundFakt.Id as KundFaktId, " & _
                                                            "KundFakt.FaktDatum as KundFaktFaktDatum, " & _
                                                            "Ord.Pt as OrdPt " & _
                                                            "from KundFakt, Ord where Ord.OrderNr = KundFakt.OrderNr " & _
                                                            "And KundFakt.FaktDatum >= #" & IIf( int_status = 2, "1970-01-01", DateAdd( "yyyy", -1, Now.Date)) & "#"
                    Else
                        ' The SQL form turns the date into text with the current culture and
                        ' strips dashes. A culture that writes yyyy-MM-dd thus yields an
                        ' eight-digit yyyyMMdd literal, while a culture using other separators
                        ' leaves them in the text.
                        sqlstring = "select *, " & _
                                                            "KundFakt.Id as KundFaktId, " & _
                                                            "KundFakt.FaktDatum as KundFaktFaktDatum, " & _
                                                            "Ord.Pt as OrdPt " & _
                                                            "from KundFakt, Ord where Ord.OrderNr = KundFakt.OrderNr " & _
                                                            "And KundFakt.FaktDatum >= '" & IIf( int_status = 2, "19700101", Replace(DateAdd( "yyyy", -1, Now.Date), "-", "") ) & "'"
                    End If

                    ' A failing query is rethrown with the SQL text attached, so the log entry
                    ' written by this branch's outer catch shows the statement that failed.
                    Try
                        rsBL = New OleDb.OleDbCommand(sqlstring, connbl).ExecuteReader
                    Catch ex As Exception
                        Throw New Exception(String.Format("Error executing sqlString = {0}", sqlstring), ex)
                    End Try


                    ' Each invoice row is handled completely (all order lines read, all project
                    ' rows written) before the next invoice is read.
                    Do While rsBL.Read
                        Dim int_return as Integer = 0

                        ' Handle multiple projects on order, sum amount for each project
                        Dim pt As Object = rsBL.Item("OrdPt")
                        ' order_amount is the whole invoice amount; it is written as
                        ' dec_invoice_total on every project row of this invoice.
                        Dim order_amount As Decimal = toSQLdec(rsBL.Item("BeloppSek"))
                        Dim sqlLines As String
                        Dim orderno As String = ""
                        ' With select * over KundFakt and Ord, which both have OrderNr, the Access
                        ' result exposes the joined column as Ord.OrderNr while the SQL path reads
                        ' it as OrderNr.
                        If accessType = "SQL" Then
                            orderno = rsBL.item("OrderNr")
                        Else
                            orderno = rsBL.Item("Ord.OrderNr")
                        End If
                        ' orderno is placed without quotes, so OrderLn.OrderNr is compared as a
                        ' number.
                        sqlLines = String.Format("select * from OrderLn where OrderNr = {0}", orderno)
                        Dim rsBL2 As OleDb.OleDbDataReader
                        Try
                            ' The line reader runs on connbl2 because connbl still has the invoice
                            ' reader open; it is closed after the loop below, before the next
                            ' invoice opens another one.
                            rsBL2 = New OleDb.OleDbCommand(sqlLines, connbl2).ExecuteReader
                        Catch ex As Exception
                            Throw New Exception(String.Format("Error executing sqlLines = {0}", sqlLines), ex)
                        End Try

                        Dim projectsSum As Decimal = 0

                        Dim projectToAmount As New Dictionary(Of String, Decimal)

                        ' Every line's PrisNetto, with null counted as 0, goes into projectsSum,
                        ' and lines with a non-empty Pt are also summed per project. Example:
                        ' lines (P1, 100), (P2, 50) and (no project, 30) give projectsSum 180 and
                        ' the map P1=100, P2=50. Because the map is not empty, projectsSum is not
                        ' written and the 30 appears in no row.
                        Do While rsBL2.Read
                            Dim pt1 As Object = rsBL2.Item("Pt")
                            Dim price As Object = rsBL2.Item("PrisNetto")
                            If IsDBNull(price) Then
                                price = 0.0
                            End If

                            Try
                                projectsSum += price

                                If pt1 = "" Then
                                    Continue Do
                                End If

                                If projectToAmount.ContainsKey(pt1) Then
                                    projectToAmount(pt1) += price
                                Else
                                    projectToAmount(pt1) = price
                                End If
                            Catch ex As Exception
                                Throw New Exception("Error summing up the project rows", ex)
                            End Try


                        Loop
                        rsBL2.Close()

                        ' When no line has a project, one entry is made from the header pt with
                        ' the sum of all lines, so every invoice yields at least one row to write.
                        If projectToAmount.Count = 0 Then
                            projectToAmount.Add(pt, projectsSum)
                        End If

                        ' The invoice is type K when the text of OrderSummaNetto begins with a
                        ' minus sign, otherwise F; the test is on the string form, so any negative
                        ' value gives K.
                        Dim invoicetype As String = "F"
                        If Left(rsBL.item("OrderSummaNetto"), 1) = "-" Then
                            invoicetype = "K"
                        End If

                        ' One imported_invoice row is kept per invoice and project. The key is the
                        ' KundFakt id, the company, and the three values getProjectSegments
                        ' returns for the project code at indexes 0, 1 and 2.
                        For Each ptToAmount As KeyValuePair(Of String, Decimal) In projectToAmount
                            Dim sqlstring1 As String = ""

                            Try
                                Dim apt As String = ptToAmount.Key
                                Dim aAmount As Decimal = ptToAmount.Value

                                    ' dec_sum takes this project's share while dec_invoice_total
                                    ' repeats the invoice amount. In the example above, the P1 row
                                    ' gets 100 and the P2 row 50, both with the same total.
                                    sqlstring1 = "update imported_invoice set " & _
                                                    "time_invoicedate = '" &  Left(toSQLstr(rsBL.item("KundFaktFaktDatum")),20)  & "', " & _
                                                    "str_customername = '" & Left(toSQLstr(rsBL.item("Name")),50)  & "', " & _
                                                    "str_invoicetype = '" & Left(toSQLstr(invoicetype),10)  & "', " & _
                                                    "dec_sum = '" & toSQLdec(aAmount) & "', " & _
                                                    "dec_invoice_total = '" & toSQLdec(order_amount)  & "' " & _
                                                    "where int_documentno = '" & toSQLstr(rsBL.item("KundFaktId")) & "' " & _
                                                    "and int_company = " & __global__externalSyncConfig.Company & " " & _
                                                    "and int_project0 = " & toSQLint(getProjectSegments(apt, 0)) & " " & _
                                                    "and int_project1 = " & toSQLint(getProjectSegments(apt, 1)) & " " & _
                                                    "and int_project2 = " & toSQLint(getProjectSegments(apt, 2))

                                    int_return = new SqlClient.SqlCommand(sqlstring1, conn2).ExecuteNonQuery
                                ' No row for this invoice and project combination exists, so one
                                ' is inserted, with str_project keeping the full project code next
                                ' to its three segments.
                                If int_return = 0 Then
                                    sqlstring1 = "insert into imported_invoice " & _
                                                "(int_documentno, int_company, " & _
                                                "time_invoicedate, str_customername, " & _
                                                "str_invoicetype, dec_sum, dec_invoice_total, int_project0, int_project1, int_project2, str_project) " & _
                                                "values ('" & toSQLstr(rsBL.item("KundFaktId")) & "', " & _
                                                __global__externalSyncConfig.Company & ", " & _
                                                "'" & Left(toSQLstr(rsBL.item("KundFaktFaktDatum")), 20) & "', " & _
                                                "'" & Left(toSQLstr(rsBL.item("Name")), 50) & "', " & _
                                                "'" & Left(toSQLstr(invoicetype), 10) & "', " & _
                                                "'" & toSQLdec(aAmount) & "', " & _
                                                "'" & toSQLdec(order_amount) & "', " & _
                                                toSQLint(getProjectSegments(apt, 0)) & ", " & _
                                                toSQLint(getProjectSegments(apt, 1)) & ", " & _
                                                toSQLint(getProjectSegments(apt, 2)) & ", " & _
                                                "'" & toSQLstr(apt) & "'" & ")"
                                    Call New SqlClient.SqlCommand(sqlstring1, conn2).ExecuteNonQuery()
                                End If
                            Catch ex As Exception
                                ' The wrapped exception carries the statement text and ends the
                                ' whole branch through the outer catch, so later invoices in this
                                ' run are not written.
                                Throw New Exception(String.Format("Error inserting/updating invoice with sql: {0}", sqlstring1), ex)
                            End Try

                        Next
                        int_invoices = int_invoices + 1

                        ' time_sync is stamped once per invoice, after all its project rows are
                        ' written.
                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL.Close

                    ' Both source connections are closed here, once the invoice loop has finished.
                    Call closeblconnection(connbl)
                    Call closeblconnection(connbl2)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLInvoice: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLInvoicePayment ' Invoice Payment
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_invoice_payment where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_invoices As Integer = 0
                    ' Payments read every invoice joined to its order with no date filter;
                    ' int_status affects only the delete above, not which rows are read.
                    Dim rsBL4 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select *, " & _
                                                        "KundFakt.Id as KundFaktId, " & _
                                                        "KundFakt.FaktDatum as KundFaktFaktDatum, " & _
                                                        "Ord.Pt as OrdPt " & _
                                                        "from KundFakt, Ord where Ord.OrderNr = KundFakt.OrderNr", connbl).ExecuteReader

                    Do While rsBL4.Read
                        Dim int_return As Integer = 0
                        Dim lastBetDatum = ""
                        ' Only invoices whose Betald converts to True are written; unpaid ones are
                        ' skipped without a write or a time_sync stamp.
                        If CBool(rsBL4.Item("Betald")) Then
                            ' A null LastBetDatum becomes an empty string, then is cut to 20
                            ' characters and passed as @time_payment_date.
                            If IsDBNull(rsBL4.Item("LastBetDatum")) Then
                                lastBetDatum = ""
                            Else
                                lastBetDatum = rsBL4.Item("LastBetDatum")
                            End If
                            Dim orderSumma As Decimal = toSQLdec(rsBL4.item("OrderSummaNetto"))
                            Dim invoiceNo As String = toSQLstr(rsBL4.Item("KundFaktId"))
                            lastBetDatum = Left(toSQLstr(lastBetDatum), 20)

                            Dim sqlstring As String
                                ' Unlike most branches this upsert uses parameters. The key is
                                ' company plus invoice number, so there is one payment row per
                                ' invoice holding the net order sum as dec_sum.
                                sqlstring = "update imported_invoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_company = @int_company and int_documentno = @int_documentno"

                                Dim sqlcommand As New SqlClient.SqlCommand(sqlstring, conn2)
                                sqlcommand.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                                sqlcommand.Parameters.AddWithValue("@dec_sum", orderSumma)
                                sqlcommand.Parameters.AddWithValue("@int_documentno", invoiceNo)
                                sqlcommand.Parameters.AddWithValue("@time_payment_date", lastBetDatum)

                                ' The row count of the update decides whether the insert below
                                ' runs.
                                int_return = sqlcommand.ExecuteNonQuery
                            ' The insert is built on a new command with the same four parameters,
                            ' only when the update matched no row.
                            If int_return = 0 Then
                                sqlstring = "insert into imported_invoice_payment (int_company, dec_sum, int_documentno, time_payment_date) values (@int_company, @dec_sum, @int_documentno, @time_payment_date)"
                                sqlcommand = New SqlClient.SqlCommand(sqlstring, conn2)
                                sqlcommand.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                                sqlcommand.Parameters.AddWithValue("@dec_sum", orderSumma)
                                sqlcommand.Parameters.AddWithValue("@int_documentno", invoiceNo)
                                sqlcommand.Parameters.AddWithValue("@time_payment_date", lastBetDatum)

                                int_return = sqlcommand.ExecuteNonQuery
                            End If

                            int_invoices = int_invoices + 1

                            ' time_sync is stamped only for paid invoices.
                            Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                        End If
                    Loop
                    rsBL4.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLInvoicePayment: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLPrice ' Price
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_price where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_prices As Integer = 0
                    ' Standard prices: each product gives five rows, one per price list '1' to
                    ' '5'. Each row takes its price from the column UtPris1 to UtPris5 with the
                    ' same number. The key is price list, ProdNr cut to 50, and company.
                    Dim rsBL5 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Prod", connbl).ExecuteReader
                    Do While rsBL5.Read
                        For i = 1 to 5
                            Dim int_return as Integer = 0
                                int_return = new SqlClient.SqlCommand("update imported_price set dec_price = '" & toSQLdec(rsBL5.Item("UtPris" & i)) & "' " & _
                                                "where str_pricelist = '" & i & "' " & _
                                                "and str_no = '" & Left(toSQLstr(rsBL5.Item("ProdNr")), 50) & "' " & _
                                                "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                            If int_return = 0 Then
                                Call New SqlClient.SqlCommand("insert into imported_price (str_pricelist, str_no, dec_price, int_company) values ('" & i & "', " & _
                                                "'" & Left(toSQLstr(rsBL5.Item("ProdNr")), 50) & "', " & _
                                                "'" & toSQLdec(rsBL5.Item("UtPris" & i)) & "', " & _
                                                __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                            End If
                        Next i

                    Loop
                    rsBL5.Close()

                    ' Customers that have discount rows are mapped from Id to their Prislista
                    ' number.
                    rsBL5 = New OleDb.OleDbCommand("select distinct KundId, Prislista from Kund, KundRabatt where Kund.Id = KundRabatt.KundId", connbl).ExecuteReader()
                    Dim PricelistToCustomer As New Hashtable
                    Do While rsBL5.Read()
                        ' The Hashtable key is the Id as text; if one Id comes with more than one
                        ' Prislista value, the last one read replaces the earlier ones.
                        PricelistToCustomer(CStr(rsBL5.Item("KundId"))) = rsBL5.Item("Prislista")
                    Loop

                    rsBL5.Close()

                    For Each kId As Object In PricelistToCustomer.Keys
                        ' For each such customer the product list is read with that customer's own
                        ' list price: a Prislista of 3 selects UtPris3 as UtPris. The left join
                        ' keeps every product and leaves the discount columns null where the
                        ' customer has no KundRabatt row for that ProdNr.
                        rsBL5 = New OleDb.OleDbCommand(
                            "select ProdNr, InPris, UtPris" & PricelistToCustomer(kId) & " as UtPris, " &
                            "KundRabatt.Pris as RabattPris, " &
                            "KundRabatt.Rabatt as RabattProcent, " &
                            "KundRabatt.TG as RabattTG " &
                            "from Prod " &
                            "left join (select * from KundRabatt where KundId = '" & toSQLstr(kId) & "') as KundRabatt " &
                            "on KundRabatt.Id = Prod.ProdNr", connbl).ExecuteReader

                        ' All rows are read into memory first because the three flags below look
                        ' at every product of the customer before any price is chosen; the
                        ' anonymous objects are read late-bound further down.
                        Dim allPrices As New List(Of Object)

                        Try
                            Do While rsBL5.Read()
                                allPrices.Add(New With {
                                              .ProdNr = rsBL5.Item("ProdNr"),
                                              .OutPrice = rsBL5.Item("UtPris"),
                                              .InPrice = rsBL5.Item("InPris"),
                                              .DiscountPercent = rsBL5.Item("RabattProcent"),
                                              .DiscountPrice = rsBL5.Item("RabattPris"),
                                              .DiscountTg = rsBL5.Item("RabattTG")
                                              })
                            Loop
                            rsBL5.Close()
                        Catch ex As Exception
                            Serilog.Log.Error(ex, String.Format("Error populating PriceDictionary {0} {1}", ex.Message, ex.InnerException?.Message))
                            Throw New Exception("Error populating PriceDictionary", ex)
                        End Try

                        ' The flags are set per customer, not per product, by comparing the
                        ' value's text with "0". Null reads as "", and "", "0" and "-5" do not
                        ' compare greater, while "5" does.
                        Dim haveDiscountPercent As Boolean = allPrices.Any(Function(o) o.DiscountPercent.ToString > "0")
                        ' The fixed-price flag also excludes "0,0000". As text that value compares
                        ' greater than "0" because it is longer with the same first character. The
                        ' exclusion only matches a zero written with a comma decimal separator.
                        Dim haveDiscountPrice As Boolean = allPrices.Any(Function(o) o.DiscountPrice.ToString > "0" And o.DiscountPrice.ToString <> "0,0000")
                        Dim haveDiscountTg As Boolean = allPrices.Any(Function(o) o.DiscountTg.ToString > "0")

                        If (haveDiscountTg And haveDiscountPrice) Or (haveDiscountTg And haveDiscountPercent) Or (haveDiscountPrice And haveDiscountPercent) Then
                            Dim priceRows = allPrices.Select(Function(o) $"{o.ProdNr}, {o.OutPrice}, {o.InPrice}, {o.DiscountPercent}, {o.DiscountPrice}, {o.DiscountTg}").ToArray
                        End If

                        Try
                            For Each el_el As Object In allPrices
                                Dim priceToInsert As String = ""

                                Try
                                    ' The price is chosen for each product in this order: a fixed
                                    ' discount price, then a percentage off the customer's list
                                    ' price, then a price from the TG value, then the plain list
                                    ' price. Each step runs only while priceToInsert is still
                                    ' empty, and only when the customer-wide flag for that kind is
                                    ' set.
                                    If priceToInsert = "" AndAlso haveDiscountPrice AndAlso el_el.DiscountPrice.ToString() > "0" AndAlso el_el.DiscountPrice.ToString() <> "0,0000" Then
                                        priceToInsert = el_el.DiscountPrice.ToString()
                                    End If

                                    ' A product without a discount row has an empty
                                    ' DiscountPercent text, so it skips this step even when the
                                    ' customer has percentages on other products.
                                    If priceToInsert = "" AndAlso (haveDiscountPercent And el_el.DiscountPercent.ToString() <> "") Then
                                        Dim outPrice As Double = Double.Parse(el_el.OutPrice.ToString())
                                        Dim discountPercent As Double = Double.Parse(el_el.DiscountPercent.ToString())
                                        ' Example: OutPrice 200 and DiscountPercent 25 give 200 ×
                                        ' 75 / 100 = 150. Double.Parse and CStr both use the
                                        ' current culture.
                                        priceToInsert = CStr(outPrice * (100 - discountPercent) / 100)
                                    End If

                                    If priceToInsert = "" AndAlso haveDiscountTg Then
                                        Dim iPrice As Double = Double.Parse(el_el.InPrice.ToString())
                                        Dim dTg As Double = Double.Parse(el_el.DiscountTg.ToString())
                                        ' The price is InPrice divided by (1 − TG/100): InPrice 60
                                        ' with TG 40 gives 60 / 0.6 = 100. When the flag is set
                                        ' but this product's TG is null, Double.Parse gets "" and
                                        ' throws. The catch below then logs the row and skips the
                                        ' product.
                                        priceToInsert = CStr(iPrice / (1 - dTg / 100))
                                    End If

                                    ' With no discount rule applied, the product gets the
                                    ' customer's list price unchanged.
                                    If priceToInsert = "" Then
                                        priceToInsert = el_el.OutPrice
                                    End If
                                Catch ex As Exception
                                    Serilog.Log.Error(ex, String.Format("{0}, {1}, {2}, {3}, {4}, {5}", el_el.ProdNr, el_el.OutPrice, el_el.InPrice, el_el.DiscountPercent, el_el.DiscountPrice, el_el.DiscountTg))
                                    Continue For
                                End Try

                                Dim int_return As Integer = 0
                                    ' Customer price lists are stored with a leading "0" before
                                    ' the customer id; customer 12 becomes "012", which never
                                    ' equals the standard lists "1" to "5" written above.
                                    int_return = new sqlclient.sqlcommand("update imported_price set dec_price = '" & toSQLdec(priceToInsert) & "' " &
                                                    "where str_pricelist = '0" & toSQLstr(kId) & "' " &
                                                    "and str_no = '" & Left(toSQLstr( el_el.ProdNr ), 50) & "' " &
                                                    "and int_company = " & __global__externalSyncConfig.Company, conn2).executenonquery
                                If int_return = 0 Then
                                    Call New SqlClient.SqlCommand("insert into imported_price (str_pricelist, str_no, dec_price, int_company) values ('0" & toSQLstr(kId) & "', " &
                                                     "'" & Left(toSQLstr( el_el.ProdNr ), 50) & "', " &
                                                     "'" & toSQLdec(priceToInsert) & "', " &
                                                     __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                                End If

                                int_prices = int_prices + 1

                                ' time_sync is stamped per product per customer; a product skipped
                                ' by the catch above is neither written nor stamped.
                                Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery

                            Next
                        Catch ex As Exception
                            ' A write failure is rethrown and ends the price branch through its
                            ' outer catch, so customers after the failing one get no prices in
                            ' this run.
                            Serilog.Log.Error(ex, String.Format("Error writing to db {0}", ex.Message))
                            Throw New Exception("Error writing to db", ex)
                        End Try

                    Next


                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLPrice:" & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLPricelist ' Pricelist
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_pricelist where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_pricelists As Integer = 0
                    Dim rsBL6 As OleDb.OleDbDataReader
                    ' The five standard price lists are created with str_no '1' to '5' and the
                    ' name Prislista plus the number, matching the str_pricelist values the price
                    ' branch writes.
                    For i = 1 To 5
                        Dim int_return as Integer = 0
                            int_return = new SqlClient.SqlCommand("update imported_pricelist set " & _
                                            "str_name = 'Prislista " & i & "' " & _
                                            "where str_no = '" & i & "' " & _
                                            "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery

                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_pricelist " & _
                                            "(str_no, str_name, int_company) " & _
                                            "values ('" & i & "', " & _
                                            "'" & "Prislista " & i & "', " & _
                                            __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If

                    Next

                    ' Each customer with discount rows gets its own price list, numbered "0" plus
                    ' the customer id and named after the customer. This is the same numbering the
                    ' price branch uses for customer prices.
                    rsBL6 = New OleDb.OleDbCommand("select distinct KundId, Name from KundRabatt, Kund " & _
                                                     "where KundRabatt.KundId = Kund.Id ", connbl).ExecuteReader
                    Do While rsBL6.Read
                        Dim int_return as Integer = 0
                            int_return = new SqlClient.SqlCommand("update imported_pricelist set " & _
                                            "str_name = '" & Left(toSQLstr(rsBL6.Item("Name")),50) & "' " & _
                                            "where str_no = '0" & toSQLstr(rsBL6.Item("KundId")) & "' " & _
                                            "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_pricelist " & _
                                            "(str_no, str_name, int_company) " & _
                                            "values ('0" & toSQLstr(rsBL6.Item("KundId")) & "', " & _
                                            "'" & Left(toSQLstr(rsBL6.Item("Name")),50) & "', " & _
                                            __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If

                        int_pricelists = int_pricelists + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop

                    rsBL6.Close()

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLPricelist: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLSupplierInvoice ' Supplierinvoice
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_supplierinvoice where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_supplierinvoices As Integer = 0
                    Dim rsBL7 As OleDb.OleDbDataReader = Nothing
                    Dim sqlstring As String = ""
                    ' Supplier invoices group SubTr rows with Ursprung 'L' per running number and
                    ' project, summing their Belopp into BeloppSek, while Levfakt's own BeloppSek
                    ' is returned as BeloppSekIncMoms. The date filter works as in the invoice
                    ' branch: one year back, or all history when int_status is 2.
                    If accessType = "Access" Then
                        sqlstring = "select LopNr, " & _
                                        "SubTr.Pt as Pt, " & _
                                        "FaktDatum, " & _
                                        "FaktNr, " & _
                                        "Lev.Name as Name, " & _
                                        "BeloppSek as BeloppSekIncMoms, " & _
                                        "sum(Belopp) as BeloppSek, " & _
                                        "Betald, " & _
                                        "LastBetDatum " & _
                                        "from Levfakt, SubTr, Lev " & _
                                        "where Levfakt.Id = SubTr.BatchId " & _
                                        "and Levfakt.LevId = Lev.Id " & _
                                        "and FaktDatum >= #" & IIf( int_status = 2, "1970-01-01", DateAdd( "yyyy", -1, Now.Date)) & "# " & _
                                        "and SubTr.Ursprung = 'L' " & _
                                        "group by LopNr, SubTr.Pt, FaktDatum, FaktNr, Lev.Name, Betald, LastBetDatum, BeloppSek"
                    Else
                        sqlstring = "select LopNr, " & _
                                        "SubTr.Pt as Pt, " & _
                                        "FaktDatum, " & _
                                        "FaktNr, " & _
                                        "Lev.Name as Name, " & _
                                        "BeloppSek as BeloppSekIncMoms, " & _
                                        "sum(Belopp) as BeloppSek, " & _
                                        "Betald, " & _
                                        "LastBetDatum " & _
                                        "from Levfakt, SubTr, Lev " & _
                                        "where Levfakt.Id = SubTr.BatchId " & _
                                        "and Levfakt.LevId = Lev.Id " & _
                                        "and FaktDatum >= '" & IIf( int_status = 2, "19700101", Replace(DateAdd( "yyyy", -1, Now.Date), "-", "") ) & "' " & _
                                        "and SubTr.Ursprung = 'L' " & _
                                        "group by LopNr, SubTr.Pt, FaktDatum, FaktNr, Lev.Name, Betald, LastBetDatum, BeloppSek"
                    End If

                    rsBL7 = New OleDb.OleDbCommand(sqlstring, connbl).ExecuteReader
                    Do While rsBL7.Read
                        ' Rows without a project are skipped; OrElse stops before the comparison
                        ' with "" when Pt is null.
                        If Not (rsBL7.Item("Pt") Is DBNull.Value OrElse rsBL7.Item("Pt") = "") Then

                            Dim int_return As Integer = 0
                            Dim invoicetype As String = "F"
                            ' The type is K when the summed amount is negative, otherwise F.
                            If rsBL7.Item("BeloppSek") < 0 Then
                                invoicetype = "K"
                            End If

                                ' The key is LopNr cut to 50, the company and the three project
                                ' segments, so a supplier invoice split over several projects
                                ' gives one row per project.
                                int_return = new SqlClient.SqlCommand("update imported_supplierinvoice set " & _
                                            "time_supplierinvoicedate = '" & Left(toSQLstr(rsBL7.item("FaktDatum")),20)  & "', " & _
                                            "str_suppliername = '" & Left(toSQLstr(rsBL7.Item("Name")),50)  & "', " & _
                                            "str_supplierinvoicetype = '" & Left(toSQLstr(invoicetype),10)  & "', " & _
                                            "dec_sum = '" & toSQLdec(rsBL7.Item("BeloppSek")) & "', " & _
                                            "str_supplierinvoiceno = '" & Left(toSQLstr(rsBL7.Item("FaktNr")),50)  & "', " & _
                                            "dec_invoice_total = '" & toSQLdec(rsBL7.Item("BeloppSekIncMoms")) & "' " & _
                                            "where int_documentno = '" & Left(toSQLstr(rsBL7.Item("LopNr")), 50) & "' " & _
                                            "and int_company = " & __global__externalSyncConfig.Company & " " & _
                                            "and int_project0 = " & toSQLint(getProjectSegments(rsBL7.Item("Pt"), 0)) & " " & _
                                            "and int_project1 = " & toSQLint(getProjectSegments(rsBL7.Item("Pt"), 1)) & "  " & _
                                            "and int_project2 = " & toSQLint(getProjectSegments(rsBL7.Item("Pt"), 2)), conn2).ExecuteNonQuery
                            If int_return = 0 Then
                                Call New SqlClient.SqlCommand("insert into imported_supplierinvoice " & _
                                            "(int_project0, int_project1, int_project2, str_project, " & _
                                            "int_documentno, int_company, " & _
                                            "time_supplierinvoicedate, " & _
                                            "str_suppliername, str_supplierinvoicetype, " & _
                                            "dec_sum, " & _
                                            "str_supplierinvoiceno, " & _
                                            "dec_invoice_total ) " & _
                                            "values (" & toSQLint(getProjectSegments(rsBL7.Item("Pt"), 0)) & ", " & _
                                            toSQLint(getProjectSegments(rsBL7.Item("Pt"), 1)) & ", " & _
                                            toSQLint(getProjectSegments(rsBL7.Item("Pt"), 2)) & ", " & _
                                            "'" & toSQLstr(rsBL7.Item("Pt")) & "', " & _
                                            "'" & Left(toSQLstr(rsBL7.Item("LopNr")), 50) & "', " & _
                                            __global__externalSyncConfig.Company & ", " & _
                                            "'" & Left(toSQLstr(rsBL7.Item("FaktDatum")), 20) & "', " & _
                                            "'" & Left(toSQLstr(rsBL7.Item("Name")), 50) & "', " & _
                                            "'" & Left(toSQLstr(invoicetype), 10) & "', " & _
                                            "'" & toSQLdec(rsBL7.Item("BeloppSek")) & "', " & _
                                            "'" & Left(toSQLstr(rsBL7.Item("FaktNr")), 50) & "', " & _
                                            "'" & toSQLdec(rsBL7.Item("BeloppSekIncMoms")) & "' " & _
                                            ")", conn2).ExecuteNonQuery
                            End If

                            int_supplierinvoices = int_supplierinvoices + 1

                            Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                        End If
                    Loop
                    rsBL7.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLSupplierinvoice: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLSupplierinvoicePayment ' Supplierinvoice Payment
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Serilog.Log.Information("Resync")
                        Call New SqlClient.SqlCommand("delete from imported_supplierinvoice_payment where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_supplierinvoices As Integer = 0
                    Dim rsBL8 As OleDb.OleDbDataReader = Nothing
                    Dim sqlstring As String = ""
                    ' Supplier payments use a fixed start date instead of the one-year window, and
                    ' int_status affects only the delete above.
                    If accessType = "Access" Then
                        sqlstring = "select LopNr, " & _
                                        "SubTr.Pt as Pt, " & _
                                        "FaktDatum, " & _
                                        "FaktNr, " & _
                                        "Lev.Name as Name, " & _
                                        "sum(Belopp) as BeloppSek, " & _
                                        "Betald, " & _
                                        "LastBetDatum " & _
                                        "from Levfakt, SubTr, Lev " & _
                                        "where Levfakt.Id = SubTr.BatchId " & _
                                        "and Levfakt.LevId = Lev.Id " & _
                                        "and FaktDatum >= #2012-01-01# " & _
                                        "and SubTr.Ursprung = 'L' " & _
                                        "group by LopNr, SubTr.Pt, FaktDatum, FaktNr, Lev.Name, Betald, LastBetDatum"
                    Else
                        sqlstring = "select LopNr, " & _
                                        "SubTr.Pt as Pt, " & _
                                        "FaktDatum, " & _
                                        "FaktNr, " & _
                                        "Lev.Name as Name, " & _
                                        "sum(Belopp) as BeloppSek, " & _
                                        "Betald, " & _
                                        "LastBetDatum " & _
                                        "from Levfakt, SubTr, Lev " & _
                                        "where Levfakt.Id = SubTr.BatchId " & _
                                        "and Levfakt.LevId = Lev.Id " & _
                                        "and FaktDatum >= '20120101' " & _
                                        "and SubTr.Ursprung = 'L' " & _
                                        "group by LopNr, SubTr.Pt, FaktDatum, FaktNr, Lev.Name, Betald, LastBetDatum"
                    End If

                    Dim int_supplierinvoicepayments As Integer = 0
                    rsBL8 = New OleDb.OleDbCommand(sqlstring, connbl).ExecuteReader
                    Do While rsBL8.Read
                        Dim supplierinvoiceNo As String = Left(toSQLstr(rsBL8.Item("LopNr")), 50)
                        Dim supplierinvoiceAmount As Decimal = toSQLdec(rsBL8.Item("BeloppSek"))
                        Dim supplierinvoiceBetald As Boolean = rsBL8.Item("Betald")
                        Dim supplierinvoiceLastBetDatum As String = Left(toSQLstr(rsBL8.Item("LastBetDatum")), 20)

                        ' Only paid supplier invoice rows are written; unpaid rows leave the table
                        ' and time_sync untouched.
                        If supplierinvoiceBetald Then

                            Dim int_return As Integer = 0

                                ' The key is company plus LopNr only, while the query returns one
                                ' row per project. For a supplier invoice over several projects,
                                ' each row overwrites dec_sum, so the stored value is the sum for
                                ' the last project row read.
                                sqlstring = "update imported_supplierinvoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_company = @int_company and int_documentno = @int_documentno"

                                Dim sqlcommand As New SqlClient.SqlCommand(sqlstring, conn2)
                                sqlcommand.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                                sqlcommand.Parameters.AddWithValue("@dec_sum", supplierinvoiceAmount)
                                sqlcommand.Parameters.AddWithValue("@int_documentno", supplierinvoiceNo)
                                sqlcommand.Parameters.AddWithValue("@time_payment_date", supplierinvoiceLastBetDatum)

                                int_return = sqlcommand.ExecuteNonQuery

                            If int_return = 0 Then

                                sqlstring = "insert into imported_supplierinvoice_payment (int_company, dec_sum, int_documentno, time_payment_date) values (@int_company, @dec_sum, @int_documentno, @time_payment_date)"
                                sqlcommand = New SqlClient.SqlCommand(sqlstring, conn2)
                                sqlcommand.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
                                sqlcommand.Parameters.AddWithValue("@dec_sum", supplierinvoiceAmount)
                                sqlcommand.Parameters.AddWithValue("@int_documentno", supplierinvoiceNo)
                                sqlcommand.Parameters.AddWithValue("@time_payment_date", supplierinvoiceLastBetDatum)

                                int_return = sqlcommand.ExecuteNonQuery

                            End If

                            int_supplierinvoices = int_supplierinvoices + 1

                            ' time_sync is stamped only for paid rows.
                            Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                            int_supplierinvoicepayments = int_supplierinvoicepayments + 1
                        End If
                    Loop
                    rsBL8.Close()

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "ERROR externalSyncImportBLSupplierinvoicePayment: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLVoucher ' Voucher
                Try
                    ' Rows whose account text appears anywhere in Parameter2 are skipped. The test
                    ' is a substring match on the whole text, so with Parameter2 "1930,2440" an
                    ' account "193" is skipped as well.
                    Dim int_accounts_exist_in_fortnox As String = __global__externalSyncConfig.Parameter2
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_voucher where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_vouchers As Integer = 0
                    Dim sqlstring As String = ""
                    ' Vouchers are summed per date, project, texts, verification number, line,
                    ' origin and account. The left join adds the header text, which is used when
                    ' the line text is empty.
                    If accessType = "Access" Then
                        sqlstring = "select Datum, " & _
                                    "sum(Belopp) as sumbelopp, " & _
                                    "Pt, " & _
                                    "VerTr.Text as VerTrText, " & _
                                    "VerHuv.Text as VerHuvText, " & _
                                    "VerTr.VerNo as VerTrVerNo, " & _
                                    "VerTr.Line as VerTrLine, " & _
                                    "VerTr.Ursprung as VerTrUrsprung, " & _
                                    "VerTr.Kto as VerTrKto " & _
                                    "from VerTr left join VerHuv on VerTr.VerSerie = VerHuv.VerSerie " & _
                                    "And VerTr.VerNo = VerHuv.VerNo " & _
                                    "And VerTr.Period = VerHuv.Period " & _
                                    "where Datum >= #" & IIf( int_status = 2, "1970-01-01", DateAdd( "yyyy", -1, Now.Date)) & "# " & _
                                    "group by Datum, Pt, VerTr.Text, VerHuv.Text, VerTr.VerNo, VerTr.Ursprung, VerTr.Kto, VerTr.Line"
                    Else
                        sqlstring = "Select Datum, " & _
                                    "sum(Belopp) As sumbelopp, " & _
                                    "Pt, " & _
                                    "VerTr.Text As VerTrText, " & _
                                    "VerHuv.Text As VerHuvText, " & _
                                    "VerTr.VerNo As VerTrVerNo, " & _
                                    "VerTr.Line As VerTrLine, " & _
                                    "VerTr.Ursprung As VerTrUrsprung, " & _
                                    "VerTr.Kto as VerTrKto " & _
                                    "from VerTr left join VerHuv on VerTr.VerSerie = VerHuv.VerSerie " & _
                                    "And VerTr.VerNo = VerHuv.VerNo " & _
                                    "And VerTr.Period = VerHuv.Period " & _
                                    "where Datum >= '" & IIf( int_status = 2, "19700101", Replace(DateAdd( "yyyy", -1, Now.Date), "-", "") ) & "' " & _
                                    "group by Datum, Pt, VerTr.Text, VerHuv.Text, VerTr.VerNo, VerTr.Ursprung, VerTr.Kto, VerTr.Line"
                    End If
                    Dim rsBL11 As OleDb.OleDbDataReader = New OleDb.OleDbCommand(sqlstring, connbl).ExecuteReader
                    Do While rsBL11.Read
                        Dim int_return As Integer = 0
                        ' int_documentno holds SQL text, either the literal null or a digit
                        ' string, and is placed unquoted in both statements below.
                        Dim int_documentno As String = "null"
                        If Len(rsBL11.Item("VerTrText")) > 0 Then
                            If InStr(rsBL11.Item("VerTrText"), "[") > 0 Then
                                ' A document number in square brackets in the line text is taken,
                                ' so "Payment [1234] x" gives "1234". With "[" but no "]",
                                ' everything after the first "[" is taken and the digit check
                                ' below decides.
                                int_documentno = Split(Split(rsBL11.Item("VerTrText"), "[")(1), "]")(0)
                            End If
                        End If
                        Dim text = rsBL11.Item("VerTrText")
                        ' An empty or blank line text is replaced by the header text. A header
                        ' containing Kundfaktura and a space gives its second word as the number,
                        ' so "Kundfaktura 555 x" gives "555".
                        If Trim(text) = "" Then
                            text = rsBL11.Item("VerHuvText")
                            If InStr(rsBL11.Item("VerHuvText"), "Kundfaktura") > 0 AndAlso InStr(rsBL11.Item("VerHuvText"), " ") > 0 Then
                                int_documentno = Split(rsBL11.Item("VerHuvText"), " ")(1)
                            End If
                        End If
                        ' Anything but digits with optional surrounding whitespace becomes null,
                        ' so only a digit string or null is written into the statements.
                        If Not Regex.IsMatch(int_documentno, "^\s*\d+\s*$") Then
                            int_documentno = "null"
                        End If
                        'Skip vouchers with account numbers in fortnox. Case 3420.
                        If Not int_accounts_exist_in_fortnox.Contains(toSQLstr(rsBL11.Item("VerTrKto"))) Then


                                ' Only accounts not found in Parameter2 get here. The key is
                                ' document number, origin type, account, line number, company and
                                ' verification number. InlineIf turns the document test into "is
                                ' null" for the null case, since "= null" matches no row in SQL.
                                int_return = new SqlClient.SqlCommand("update imported_voucher set " & _
                            "time_date = '" & Left(toSQLstr(rsBL11.Item("Datum")),50)  & "', " & _
                            "str_info = '" & Left(toSQLstr(text),500)  & "', " & _
                            "dec_sum = '" & toSQLdec(rsBL11.Item("sumbelopp")) & "', " & _
                            "int_project0 = '" & toSQLint(getProjectSegments(rsBL11.Item("Pt"), 0)) & "', " & _
                            "int_project1 = '" & toSQLint(getProjectSegments(rsBL11.Item("Pt"), 1)) & "', " & _
                            "int_project2 = '" & toSQLint(getProjectSegments(rsBL11.Item("Pt"), 2)) & "', " & _
                            "str_project = '" & toSQLstr(rsBL11.Item("Pt")) & "', " & _
                            "str_yearid = '" & "" & "', " & _
                            "int_deleted = '" & "0" & "' " & _
                            "where int_documentno " & InlineIf( int_documentno = "null", "is", "=" ) & " " & int_documentno & " " & _
                            "and str_type = '" & Left(toSQLstr(rsBL11.Item("VerTrUrsprung")),60)  & "' " & _
                            "and str_account_number = '" & toSQLstr(rsBL11.Item("VerTrKto")) & "' " & _
                            "and int_row = " & toSQLint(rsBL11.Item("VerTrLine")) & " " & _
                            "and int_company = " & __global__externalSyncConfig.Company & " " & _
                            "and int_verification = '" & rsBL11.Item("VerTrVerNo") & "' ", conn2).ExecuteNonQuery
                            If int_return = 0 Then
                                ' The insert writes the same key columns; int_documentno and the
                                ' verification number go in without quotes, so the null case
                                ' stores a real NULL.
                                Call New SqlClient.SqlCommand("insert into imported_voucher (int_documentno, str_type, int_company, time_date, str_info, dec_sum, int_row, int_project0, int_project1, int_project2, str_project, str_yearid, str_account_number, int_deleted, int_verification)" & _
                                                        " values (" & int_documentno & ", " & _
                                "'" & Left(toSQLstr(rsBL11.Item("VerTrUrsprung")),60) & "', " & _
                                __global__externalSyncConfig.Company & ", " & _
                                "'" & Left(toSQLstr(rsBL11.Item("Datum")),50) & "', " & _
                                "'" & Left(toSQLstr(text),500) & "', " & _
                                "'" & toSQLdec(rsBL11.Item("sumbelopp")) & "', " & _
                                toSQLint(rsBL11.Item("VerTrLine")) & ", " & _
                                toSQLint(getProjectSegments(rsBL11.Item("Pt"), 0)) & ", " & _
                                toSQLint(getProjectSegments(rsBL11.Item("Pt"), 1)) & ", " & _
                                toSQLint(getProjectSegments(rsBL11.Item("Pt"), 2)) & ", " & _
                                "'" & toSQLstr(rsBL11.Item("Pt")) & "', " & _
                                "'" & "" & "', " & _
                                "'" & toSQLstr(rsBL11.Item("VerTrKto")) & "', " & _
                                "'0', " & _
                                rsBL11.Item("VerTrVerNo") & ")", conn2).ExecuteNonQuery
                            End If

                            int_vouchers = int_vouchers + 1

                            Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                        End If
                    Loop
                    rsBL11.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLVoucher: " & ex.Message)
                End Try

            ' Export runs only when externalSyncToProcessExists returns True for the company. It
            ' works through pending external_sync rows instead of reading the source tables.
            Case ExternalSyncType.ExportBL ' Fortnox Invoice

                If externalSyncToProcessExists( __global__externalSyncConfig.Company ) Then

                    Dim sqlString As String = "select *, external_sync.id as id, isnull(int_attempts, 0) as int_attempts " & _
                            "from external_sync with (nolock) left join external_sync_result with (nolock) on int_external_sync = external_sync.id " & _
                            "and int_external_sync_config = " & __global__externalSyncConfig.Id & _
                            " where time_completed is null and int_company = " & _
                            __global__externalSyncConfig.Company & _
                            " and ((isnull(int_attempts, 0) = 0) " & _
                            "or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) " & _
                            "or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) " & _
                            "or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000)" & _
                            ") and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) " & _
                            "order by int_company, external_sync.id"

                    ' The object types go into a string list, which holds each enum's numeric
                    ' text, and are joined with commas into the IN clause.
                    Dim objValues As New List(Of String)
                    objValues.Add(ExternalSyncObject.Invoice)
                    objValues.Add(ExternalSyncObject.Customer)
                    objValues.Add(ExternalSyncObject.SupplierInvoice)
                    objValues.Add(ExternalSyncObject.Supplier)

                    ' The retry schedule: a row never attempted is taken at once. After one
                    ' attempt it waits more than 600 seconds from time_executed, after two more
                    ' than 7200, after three more than 72000. After four it is never taken again.
                    ' Rows already attempted that have int_noretry set are excluded, and rows come
                    ' in id order.
                    sqlString = "select *, (select str_name from salesman where salesman.id = int_salesman) as str_salesman from external_sync with (nolock) where time_completed is null and int_company = " & _
                        __global__externalSyncConfig.Company & " and int_objecttype in (" & _
                        Join(objValues.ToArray(), ",") & ") and " & _
                        "( (isnull(int_attempts, 0) = 0) " & _
                        "or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) " & _
                        "or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) " & _
                        "or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) " & _
                        ") and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) " & _
                        "order by int_company, id"

                    query = New SqlClient.SqlCommand(sqlString, conn2)
                    ' rs2 stays open on conn2 for the whole loop, so the attempt counter and
                    ' time_sync updates inside it go through conn3.
                    rs2 = query.ExecuteReader()

                    Try
                    Do While rs2.Read
                        ' connbl is opened for every pending row, before that row is processed.
                        Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)
                        ' id and int_attempts are module-level and are set here before
                        ' processEntryBL runs.
                        id = rs2("id")
                        int_attempts = rs2("int_attempts")
                        Serilog.Log.Information("Begin processing external_sync.id: " & id)

                        Dim sql As String

                        Try
                            ' The attempt count is raised before processing, so a row that fails
                            ' still moves along the retry schedule above.
                            sql = IncrementSyncAttemptsSql(id)
                            query = New SqlClient.SqlCommand(sql, conn3)
                            query.ExecuteNonQuery()

                            processEntryBL()

                            ' str_synckey records the id of the last row whose processEntryBL call
                            ' returned without an exception.
                            query = New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = " & id & _
                                " where id = " & __global__externalSyncConfig.Id, conn3)

                            query.ExecuteNonQuery()

                        Catch ex As Threading.ThreadAbortException
                            Exit Do

                        Catch ex As Exception
                            ' Any other failure is logged and the loop moves on to the next
                            ' pending row.
                            Serilog.Log.Error(ex, ex.ToString())
                        End Try
                    Loop

                    ' closeblconnection is reached only when the loop ends without leaving the
                    ' Try, while the Finally closes rs2 in every case.
                    Call closeblconnection(connbl)
                    Finally
                    rs2.Close()
                    End Try

                    Return

                End If

            Case ExternalSyncType.ImportBLRekylArticle 'Article Melroro
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)
                    ' Parameter2 filters source products by their Remarks text, and an empty
                    ' Parameter2 takes every product. These rows update the article table itself
                    ' rather than an imported_ table, and nothing is cleared here for int_status.
                    Dim productNrSpecification As String = __global__externalSyncConfig.Parameter2

                    Dim count_articles As Integer = 0
                    Dim rsBL12X As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Prod", connbl).ExecuteReader
                    Do While rsBL12X.Read
                        If InStr(rsBL12X.Item("Remarks"), productNrSpecification) > 0 Or productNrSpecification = "" Then

                            ' The unit name comes from Enhet, or from Enhet_Inpris when Enhet is
                            ' empty.
                            Dim unitMachineName = rsBL12X.Item("Enhet")
                            If unitMachineName = "" Then
                                unitMachineName = rsBL12X.Item("Enhet_Inpris")
                            End If

                            Dim intUnitNo As Integer = 0
                            ' The unit is looked up among article_unit values with LIKE, so % or _
                            ' in a unit name act as wildcards and the first match read is used.
                            rs2 = New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like '" & toSQLstr(unitMachineName) & "'", conn2).ExecuteReader()
                            If rs2.Read() Then
                                intUnitNo = rs2("int_no")
                                rs2.Close()
                            Else
                                ' The reader is closed before the insert because conn2 cannot run
                                ' another command while a reader is open on it.
                                rs2.Close()
                                ' A missing unit is created with int_no one above the current
                                ' maximum for article_unit, or 1 when there is none.
                                Call New SqlClient.SqlCommand("insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon)" & _
                                                     " values ((select id from object_property where str_name = 'article_unit'), (select isnull(max(int_no), 0) + 1 from object_value where int_property = (select id from object_property where str_name = 'article_unit'))," & _
                                                     " '" & toSQLstr(unitMachineName) & "', " & _
                                                     "'', " & _
                                                     "0, " & _
                                                     "'0,1', " & _
                                                     "'', " & _
                                                     "getdate(), " & _
                                                     "''" & _
                                                     ")", conn2).ExecuteNonQuery()
                                ' The new unit is read back by name to get the number just
                                ' assigned; if nothing is read, intUnitNo stays 0.
                                rs2 = New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like '" & toSQLstr(unitMachineName) & "'", conn2).ExecuteReader()
                                If rs2.Read() Then
                                    intUnitNo = rs2("int_no")
                                End If
                                rs2.Close()
                            End If

                            ' Articles are matched by ProdNr cut to 50 with no company filter; a
                            ' match updates name and unit, and any changed row counts as found.
                            Dim row_count As Integer = New SqlClient.SqlCommand("update article set str_name = '" & Left(toSQLstr(rsBL12X.Item("Beskr")), 50) & "', int_unit = " & intUnitNo & " where str_no = '" & Left(toSQLstr(rsBL12X.Item("ProdNr")), 50) & "'", conn2).ExecuteNonQuery
                            Dim articleNo As Integer = 0


                            If row_count > 0 Then
                                ' When several articles share the number, the first id read is
                                ' used.
                                rs2 = New SqlClient.SqlCommand("select top 1 id from article with(nolock) where str_no = '" & Left(toSQLstr(rsBL12X.Item("ProdNr")), 50) & "'", conn2).ExecuteReader
                                If rs2.Read Then articleNo = rs2.Item("id")
                                rs2.Close()
                            Else
                                ' Article number not found. Need to add a new article
                                Dim int_category As Integer = 0
                                ' A new article takes its category and type from the
                                ' default_article_category and default_article_type settings, or 0
                                ' when a setting is missing.
                                rs2 = New SqlClient.SqlCommand("select str_value from meta_setting where str_property = 'default_article_category'", conn2).ExecuteReader
                                If rs2.Read Then int_category = rs2.Item("str_value")
                                rs2.Close()

                                Dim int_type As Integer = 0
                                rs2 = New SqlClient.SqlCommand("select str_value from meta_setting where str_property = 'default_article_type'", conn2).ExecuteReader
                                If rs2.Read Then int_type = rs2.Item("str_value")
                                rs2.Close()

                                ' The new article gets dec_pricebuy from InPris, dec_price 0,
                                ' int_no 0, product type 2 and int_deleted 0.
                                Call New SqlClient.SqlCommand("insert into article (str_no, str_name, int_unit, dec_pricebuy, dec_price, int_no, int_category, int_producttype, time_created, int_deleted, int_type, int_flags) " & _
                                    "values ('" & Left(toSQLstr(rsBL12X.Item("ProdNr")), 50) & "', " & _
                                    "'" & Left(toSQLstr(rsBL12X.Item("Beskr")), 50) & "', " & _
                                    intUnitNo & ", '" & _
                                    toSQLdec(rsBL12X.Item("InPris")) & "', " & _
                                    "0, " & _
                                    "0, " & _
                                    int_category & ", 2, " & _
                                    "getdate(), " & _
                                    "0, " & int_type & ", " & _
                                    "0" & _
                                ")", conn2).ExecuteNonQuery

                                ' max(id) for the number is taken as the id of the article just
                                ' inserted.
                                rs2 = New SqlClient.SqlCommand("select max(id) from article with(nolock) where str_no = '" & Left(toSQLstr(rsBL12X.Item("ProdNr")), 50) & "'", conn2).ExecuteReader
                                If rs2.Read Then articleNo = rs2(0)
                                rs2.Close()
                            End If

                            ' The link to the imported number uses ProdNr cut to 16, while the
                            ' article number above is cut to 50.
                            If articleNo > 0 Then
                                Dim strImportedArticleNo As String = Left(toSQLstr(rsBL12X.Item("ProdNr")), 16)
                                ' Only a link for this company with a non-null imported number is
                                ' looked for. When none exists one is inserted, and a link holding
                                ' a different number is updated in place.
                                rs2 = New SqlClient.SqlCommand("select top 1 id, str_imported_articleno from article_imported_link with(nolock) where int_company = " & __global__externalSyncConfig.Company & " and str_imported_articleno IS NOT NULL and int_article = " & toSQLint(articleNo), conn2).ExecuteReader
                                Dim articlenoExists As Boolean = rs2.Read()
                                Dim strDbImportedArticleNo As String = If(articlenoExists, rs2.Item("str_imported_articleno"), String.Empty)
                                Dim intDbImportedArticleNoId As Integer = If(articlenoExists, rs2.Item("id"), 0)
                                rs2.Close()

                                If Not articlenoExists Then
                                    Call New SqlClient.SqlCommand("insert into article_imported_link (int_company, str_imported_articleno, int_article) values (" & __global__externalSyncConfig.Company & ", '" & _
                                        toSQLstr(strImportedArticleNo) & "', " & _
                                        toSQLint(articleNo) & ")", conn2).ExecuteNonQuery
                                ElseIf strDbImportedArticleNo <> strImportedArticleNo Then
                                    Call New SqlClient.SqlCommand($"update article_imported_link SET str_imported_articleno = '{toSQLstr(strImportedArticleNo)}' WHERE id = {toSQLint(intDbImportedArticleNoId)}", conn2).ExecuteNonQuery
                                End If
                            End If
                            count_articles = count_articles + 1
                            ' time_sync is stamped only for products that passed the Remarks
                            ' filter.
                            Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                        End If

                    Loop
                    rsBL12X.Close()

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLMelroroArticle: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLContacts ' Contacts
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_contact where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_customers As Integer = 0
                    Dim rsBL13 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from KundAdr", connbl).ExecuteReader
                    Do While rsBL13.Read
                        Dim int_return As Integer = 0
                            ' Contacts are keyed by contact id, customer number cut to 16, and
                            ' company; str_telephone2 and str_notes are always written empty.
                            int_return = new SqlClient.SqlCommand("update imported_contact set " & _
                                                            "str_name = '" & Left(toSQLstr(rsBL13.Item("YourRef")), 50) & "', " & _
                                                            "str_telephone = '" & Left(toSQLstr(rsBL13.Item("Telephone")), 20) & "', " & _
                                                            "str_telephone2 = '', " & _
                                                            "str_mobilephone ='" & Left(toSQLstr(rsBL13.Item("Mobil")), 20) & "', " & _
                                                            "str_email = '" & Left(toSQLstr(rsBL13.Item("Email")), 70) & "', " & _
                                                            "str_notes = '' " & _
                                                            "where int_contactid = " & toSQLint(rsBL13.Item("Id")) & " " & _
                                                            "and str_customer_number = '" & Left(toSQLstr(rsBL13.Item("KundId")), 16) & "' " & _
                                                            "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_contact " & _
                                            "(int_company, int_contactid, str_customer_number, str_name, str_telephone, str_telephone2, str_mobilephone, str_email, str_notes) " & _
                                            "values (" & __global__externalSyncConfig.Company & ", " & _
                                            toSQLint(rsBL13.Item("Id")) & ", " & _
                                            "'" & Left(toSQLstr(rsBL13.Item("KundId")), 16) & "', " & _
                                            "'" & Left(toSQLstr(rsBL13.Item("YourRef")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsBL13.Item("Telephone")), 20) & "', " & _
                                            "'', " & _
                                            "'" & Left(toSQLstr(rsBL13.Item("Mobil")), 20) & "', " & _
                                            "'" & Left(toSQLstr(rsBL13.Item("Email")), 70) & "', " & _
                                            "''" & _
                            ")", conn2).ExecuteNonQuery
                        End If


                        int_customers = int_customers + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL13.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLContacts: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLSuppliers ' Suppliers
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_supplier where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_suppliers As Integer = 0
                    Dim rsBL14 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Lev", connbl).ExecuteReader
                    Do While rsBL14.Read
                        Dim int_return as Integer = 0
                        ' EUid values starting with SE in any case lose their first two and last
                        ' two characters, so "SE556677889901" becomes "5566778899". A value of
                        ' this kind shorter than four characters makes Mid throw and ends the
                        ' branch through its catch.
                        Dim orgNumber As Object = rsBL14.item("EUid")
                        If Left(UCase(orgNumber), 2) = "SE" Then
                            orgNumber = Mid(orgNumber, 3, Len(orgNumber) - 4)
                        End If
                            ' Suppliers are keyed by Id cut to 16 and company; Telefax is stored
                            ' in str_telephone2.
                            int_return = new SqlClient.SqlCommand("update imported_supplier set " & _
                                "str_organisation_number = '" & Left(toSQLstr(orgNumber), 14) & "', " & _
                                "str_bgiro = '" & Left(toSQLstr(rsBL14.Item("Bg")), 34) & "', " & _
                                "str_pgiro = '" & Left(toSQLstr(rsBL14.Item("Pg")), 13) & "', " & _
                                "str_telephone = '" & Left(toSQLstr(rsBL14.Item("Telephone")), 20) & "', " & _
                                "str_telephone2 = '" & Left(toSQLstr(rsBL14.Item("Telefax")), 20) & "', " & _
                                "str_name = '" & Left(toSQLstr(rsBL14.Item("Name")), 50) & "', " & _
                                "str_preacct = '" & Left(toSQLstr(rsBL14.Item("KostKonto")), 6) & "', " & _
                                "str_our_customer_number = '" & Left(toSQLstr(rsBL14.Item("CustIdAtLev")), 20) & "', " & _
                                "str_code_of_terms_of_payment = '" & Left(toSQLstr(rsBL14.Item("BetVillkor")), 50) & "' " & _
                                "where str_number = '" & Left(toSQLstr(rsBL14.Item("Id")), 16) & "' " & _
                                "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_supplier " & _
                                "(str_number, str_organisation_number, str_bgiro, str_pgiro, str_telephone, str_telephone2, str_name, str_our_customer_number, str_preacct, str_code_of_terms_of_payment, int_company) " & _
                                "values ('" & Left(toSQLstr(rsBL14.Item("Id")), 16) & "', " & _
                                "'" & Left(toSQLstr(orgNumber), 14) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("Bg")), 34) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("Pg")), 13) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("Telephone")), 20) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("Telefax")), 20) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("Name")), 50) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("CustIdAtLev")), 20) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("KostKonto")), 6) & "', " & _
                                "'" & Left(toSQLstr(rsBL14.Item("BetVillkor")), 50) & "', " & _
                                __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If

                        int_suppliers = int_suppliers + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL14.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLSuppliers: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLProfitCentres ' Profit Centres
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_profitcentre where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_nocostobjects As Integer = 0
                    Dim rsBL15 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Kst", connbl).ExecuteReader
                    Do While rsBL15.Read
                        Dim int_return as Integer = 0
                            ' Profit centres from Kst are keyed by Id cut to 6 characters and
                            ' company.
                            int_return = new SqlClient.SqlCommand("update imported_profitcentre set " & _
                            "str_name = '" & Left(toSQLstr(rsBL15.Item("Name")), 255) & "' " & _
                            "where str_code = '" & Left(toSQLstr(rsBL15.Item("Id")), 6) & "' " & _
                            "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_profitcentre " & _
                            "(str_code, str_name, int_company) " & _
                            "values ('" & Left(toSQLstr(rsBL15.Item("Id")), 6) & "', " & _
                            "'" & Left(toSQLstr(rsBL15.Item("Name")), 255) & "', " & _
                            __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If


                        int_nocostobjects = int_nocostobjects + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL15.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLProfitCentres: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLCostobject ' Cost Objects
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        ' Cost objects from Kb clear and fill the same imported_profitcentre table
                        ' as the profit-centre branch. Codes from Kst and Kb therefore share one
                        ' key per company, and a full reload of either deletes rows from both.
                        Call New SqlClient.SqlCommand("delete from imported_profitcentre where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_profitcenters As Integer = 0
                    Dim rsBL7 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Kb", connbl).ExecuteReader
                    Do While rsBL7.Read
                        Dim int_return as Integer = 0
                            int_return = new SqlClient.SqlCommand("update imported_profitcentre set " & _
                                "str_name = '" & Left(toSQLstr(rsBL7.Item("Name")), 255) & "' " & _
                                "where str_code = '" & Left(toSQLstr(rsBL7.Item("Id")), 6) & "' " & _
                                "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_profitcentre " & _
                                "(str_code, str_name, int_company) " & _
                                "values ('" & Left(toSQLstr(rsBL7.Item("Id")), 6) & "', " & _
                                "'" & Left(toSQLstr(rsBL7.Item("Name")), 255) & "', " & _
                                __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If

                        int_profitcenters = int_profitcenters + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL7.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLCostobject: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLAccounts ' Accounts
                Try

                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_account where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_accounts As Integer = 0
                    Dim rsBL18 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Konto", connbl).ExecuteReader
                    Do While rsBL18.Read
                        Dim int_return as Integer = 0
                            ' Accounts are keyed by Id cut to 6; int_projectallowed and
                            ' int_profitcentreallowed are always set to 1.
                            int_return = new SqlClient.SqlCommand("update imported_account set " & _
                                "str_text = '" & Left(toSQLstr(rsBL18.Item("Name")), 59) & "', " & _
                                "int_projectallowed = 1, " & _
                                "int_profitcentreallowed = 1 " & _
                                "where str_number = '" & Left(toSQLstr(rsBL18.Item("Id")), 6) & "' " & _
                                "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_account " & _
                                "(str_number, str_text, int_projectallowed, int_profitcentreallowed, int_company) " & _
                                "values ('" & Left(toSQLstr(rsBL18.Item("Id")), 6) & "', " & _
                                "'" & Left(toSQLstr(rsBL18.Item("Name")), 59) & "', 1, 1, " & _
                                __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If

                        int_accounts = int_accounts + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL18.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLAccounts: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLCurrencies ' Currencies
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_currency where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_currencies As Integer = 0
                    Dim rsBL20 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from Valuta", connbl).ExecuteReader
                    Do While rsBL20.Read
                        Dim int_return As Integer = 0
                            ' The update sets str_code to its own value; through its row count it
                            ' only detects whether the currency exists.
                            int_return = new SqlClient.SqlCommand("update imported_currency set " & _
                                "str_code = '" & Left(toSQLstr(rsBL20.Item("Id")), 4) & "' " & _
                                "where str_code = '" & Left(toSQLstr(rsBL20.Item("Id")), 4) & "' " & _
                                "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_currency " & _
                                "(str_code, int_company) " & _
                                "values ('" & Left(toSQLstr(rsBL20.Item("Id")), 4) & "', " & _
                                __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If

                        int_currencies = int_currencies + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL20.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLCurrencies: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLProjects ' Projects
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_project where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_projects As Integer = 0
                    ' Pt and Kund share column names, so the needed ones are read through aliases.
                    ' The left join keeps projects without a customer, and their customer fields
                    ' read as null.
                    Dim sqlstring As String = "select *, Pt.Ansvarig as Ansv, Pt.Remarks as Remarks, Pt.Id as PtId, Pt.Name as PtName, Kund.Name as KundName from Pt left join Kund on Pt.KundId = Kund.Id"

                    Serilog.Log.Information("sqlSelectString: " + sqlstring)
                    Dim rsBL19 As OleDb.OleDbDataReader = New OleDb.OleDbCommand(sqlstring, connbl).ExecuteReader

                    Do While rsBL19.Read
                        ' Null fields become "" and the others are cut to the lengths used in both
                        ' statements.
                        Dim ansvariga As String = IIf(IsDBNull(rsBL19.Item("Ansv")), "", rsBL19.Item("Ansv"))
                        Dim start_date As String = IIf(IsDBNull(rsBL19.Item("StartDatum")), "",  Left(toSQLstr(rsBL19.Item("StartDatum")),20) )
                        Dim end_date As String = IIf(IsDBNull(rsBL19.Item("SlutDatum")), "", Left(toSQLstr(rsBL19.Item("SlutDatum")),20) )
                        Dim ptId As String = IIf(IsDBNull(rsBL19.Item("PtId")), "", Left(toSQLstr(rsBL19.Item("PtId")), 10))
                        Dim ptNamn As String = IIf(IsDBNull(rsBL19.Item("PtName")), "", Left(toSQLstr(rsBL19.Item("PtName")), 50))
                        Dim kundNr As String = IIf(IsDBNull(rsBL19.Item("KundId")), "", Left(toSQLstr(rsBL19.Item("KundId")), 16))
                        Dim kundNamn As String = IIf(IsDBNull(rsBL19.Item("KundName")), "", Left(toSQLstr(rsBL19.Item("KundName")), 50))
                        Dim stYrpers As String = IIf(IsDBNull(rsBL19.Item("Kontaktperson")), "", Left(toSQLstr(rsBL19.Item("Kontaktperson")), 20))
                        Dim telephone As String = IIf(IsDBNull(rsBL19.Item("Telephone")), "", Left(toSQLstr(rsBL19.Item("Telephone")), 20))
                        Dim telefax As String = IIf(IsDBNull(rsBL19.Item("Telefax")), "", Left(toSQLstr(rsBL19.Item("Telefax")), 20))
                        Dim remarks As String = IIf(IsDBNull(rsBL19.Item("Remarks")), "", Left(toSQLstr(rsBL19.Item("Remarks")), 60))

                        Dim int_return as Integer = 0
                            ' Projects are keyed by PtId cut to 10 and company. SlutDatum fills
                            ' both str_date_of_end and str_date_of_closure, and int_closed is
                            ' always 0.
                            int_return = new SqlClient.SqlCommand("update imported_project set " & _
                                            "str_name = '" & ptNamn & "', " & _
                                            "str_date_of_beginning = '" & start_date & "', " & _
                                            "str_date_of_end = '" & end_date & "', " & _
                                            "str_date_of_closure = '" & end_date & "', " & _
                                            "str_responsible_of_project = '" & Left(toSQLstr(ansvariga),20) & "', " & _
                                            "str_customer_number = '" & kundNr & "', " & _
                                            "str_customer_name = '" & kundNamn & "', " & _
                                            "str_our_order_number = '', " & _
                                            "str_customer_order_number = '', " & _
                                            "str_customer_reference_name = '" & stYrpers & "', " & _
                                            "str_telephone = '" & telephone & "', " & _
                                            "str_fax = '" & telefax & "', " & _
                                            "str_note_about_workplace = '', " & _
                                            "str_note_about_workplace2 = '', " & _
                                            "str_note1 = '" & remarks & "', " & _
                                            "str_note2 = '', " & _
                                            "str_note3 = '', " & _
                                            "str_note4 = '', " & _
                                            "str_chart_of_accounts_type = '', " & _
                                            "int_closed = 0 " & _
                                        "where str_code_of_project = '" & ptId & "' " & _
                                        "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_project " & _
                            "(str_code_of_project, str_name, str_date_of_beginning, str_date_of_end, str_date_of_closure, " & _
                            "str_responsible_of_project, str_customer_number, str_customer_name, str_our_order_number, " & _
                            "str_customer_order_number, str_customer_reference_name, str_telephone, str_fax, str_note_about_workplace, " & _
                            "str_note_about_workplace2, str_note1, str_note2, " & _
                            "str_note3, str_note4, str_chart_of_accounts_type, int_closed, int_company) " & _
                            "values ('" & ptId & "', " & _
                            "'" & ptNamn & "', " & _
                            "'" & start_date & "', " & _
                            "'" & end_date & "', " & _
                            "'" & end_date & "', " & _
                            "'" & Left(toSQLstr(ansvariga),20) & "', " & _
                            "'" & kundNr & "', " & _
                            "'" & kundNamn & "', " & _
                            "'', " & _
                            "'', " & _
                            "'" & stYrpers & "', " & _
                            "'" & telephone & "', " & _
                            "'" & telefax & "', " & _
                            "'', " & _
                            "'', " & _
                            "'" & remarks & "', " & _
                            "'', " & _
                            "'', " & _
                            "'', " & _
                            "'', " & _
                            "0, " & _
                            __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If
                        int_projects = int_projects + 1

                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop

                    rsBL19.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLProjects: " & ex.Message)
                End Try

            Case ExternalSyncType.ImportBLDiscounts ' Discounts
                Try
                    Call openblconnection(connbl, __global__externalSyncConfig.Parameter1)

                    If int_status = 2 Then
                        Call New SqlClient.SqlCommand("delete from imported_discount where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                    End If

                    Dim int_discounts As Integer = 0
                    Dim rsBL19 As OleDb.OleDbDataReader = New OleDb.OleDbCommand("select * from KundRabatt", connbl).ExecuteReader
                    Do While rsBL19.Read
                        Dim int_return as Integer = 0
                            ' Discounts are keyed by customer id, article id and company. Each
                            ' row's Pris, Rabatt and TG are stored as read, while the price branch
                            ' derives final customer prices from the same KundRabatt data.
                            int_return = new SqlClient.SqlCommand("update imported_discount set " & _
                                            "dec_price = '" & toSQLdec(rsBL19.Item("Pris")) & "', " & _
                                            "dec_discount = '" & toSQLdec(rsBL19.Item("Rabatt")) & "', " & _
                                            "dec_coverage = '" & toSQLdec(rsBL19.Item("TG")) & "' " & _
                                            "where str_customer_no = '" & Left(toSQLstr(rsBL19.Item("KundId")), 50) & "' " & _
                                            "and str_article_no = '" & Left(toSQLstr(rsBL19.Item("Id")), 20) & "' " & _
                                            "and int_company = " & __global__externalSyncConfig.Company, conn2).ExecuteNonQuery
                        If int_return = 0 Then
                            Call New SqlClient.SqlCommand("insert into imported_discount " & _
                                            "(str_customer_no, str_article_no, dec_price, dec_discount, dec_coverage, int_company) " & _
                                            "values ('" & Left(toSQLstr(rsBL19.Item("KundId")), 50) & "', " & _
                                            "'" & Left(toSQLstr(rsBL19.Item("Id")), 20) & "', " & _
                                            "'" & toSQLdec(rsBL19.Item("Pris")) & "', " & _
                                            "'" & toSQLdec(rsBL19.Item("Rabatt")) & "', " & _
                                            "'" & toSQLdec(rsBL19.Item("TG")) & "', " & _
                                            __global__externalSyncConfig.Company & ")", conn2).ExecuteNonQuery
                        End If
                        int_discounts = int_discounts + 1

                        ' As in the other branches, time_sync is stamped per row on conn3.
                        Call New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3).ExecuteNonQuery
                    Loop
                    rsBL19.Close

                    Call closeblconnection(connbl)

                Catch ex As Exception
                    Serilog.Log.Error(ex, "Error externalSyncImportBLDiscounts: " & ex.Message)
                End Try

        End Select

    End Sub

End Module

' Exports one queued sync entry, read from the fields of rs2, into a bookkeeping database reached
' over OleDb, and reports the outcome back through the SqlClient connection conn3. processEntryBL
' picks a date syntax from the provider string and opens connbl. It then branches on
' int_objecttype to insert or update customers (Kund), projects (Pt), invoices (Ord plus OrderLn
' rows) or supplier invoices (LevFakt plus SubTr rows), with values taken from the str_data text
' through XPath-style paths such as row[j]/str_name. Document numbers come from counter rows in
' Ftgpar that are read and then advanced, and the number is written to preinvoice or
' supplierinvoice when int_writebackid is set. Every generated statement is appended to
' sql_debugdata, which is stored on the external_sync row with time_completed on success or with
' str_error on failure. The caller must have loaded rs2, id, conn3 and
' __global__externalSyncConfig before calling.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Serilog

Partial Module MelroroBL

    ''' <summary>
    ''' Takes no arguments: it reads only module state (rs2 fields, id, sync_debug,
    ''' __global__externalSyncConfig) and writes through connbl and conn3 via the shared query
    ''' variable. All work sits in one Try, so any exception from any branch ends in the Catch at
    ''' the bottom. That includes the validation exceptions with Swedish messages raised below. The
    ''' Catch records the message instead of rethrowing, and statements already run on connbl before
    ''' the failure are not undone here.
    ''' </summary>
    Public Sub processEntryBL()
        ' Collects the text of every statement sent to the bookkeeping database. Header statements
        ' are appended directly and line statements after two blank lines. It is saved to
        ' external_sync.str_debugdata on success and on failure, so the stored text shows the SQL
        ' up to the point where processing stopped.
        Dim sql_debugdata As String = ""
        Dim sql As String = ""

        ' Selects the date literal syntax used below: Access takes #value#, SQL Server a quoted
        ' string. Only a Parameter1 that contains SQLOLEDB switches to SQL; for example a
        ' connection string with Provider=SQLOLEDB gives SQL, and any other provider stays Access.
        ' Contains is case sensitive, so a lower-case sqloledb also stays Access.
        Dim dbtype = "Access"
        If __global__externalSyncConfig.Parameter1.ToString.Contains("SQLOLEDB") Then
            dbtype = "SQL"
        End If


        Try
            ' Trace lines guarded by sync_debug appear only in debug mode; the completion and
            ' error log lines further down are written every time.
            If sync_debug Then Serilog.Log.Information("Entering processEntryBL")
            ' connbl must be open before any OleDbCommand below, and it is opened with the same
            ' Parameter1 string the dialect check inspected. Both the success path and the Catch
            ' call closeblconnection, so the connection is released whichever way the method ends.
            openblconnection(connbl, __global__externalSyncConfig.Parameter1)

            Dim version As String = ""
            Dim rs3bl As OleDbDataReader

            ' version is the Par_text20 text of the A001 Ftgpar row and is consulted only when a
            ' supplier invoice is inserted, to decide whether the PausaUppdatering column is
            ' written. With no A001 row it stays empty, and an empty string sorts below 2017.2, so
            ' the column is left out.
            rs3bl = New OleDbCommand("select Par_text20 from Ftgpar where id = 'A001'", connbl).ExecuteReader
            If rs3bl.Read Then
                version = rs3bl("Par_text20")
            End If
            rs3bl.Close()

            ' meritid starts at 1 so that the first supplier invoice in an empty LevFakt table
            ' still gets an Id. The max(Id)+1 lookup replaces it otherwise, and the update path
            ' replaces it with the Id found by LopNr. It also becomes the BatchId of every SubTr
            ' row.
            Dim meritid As Integer = 1
            ' meritkst carries the document number that the writeback near the end sends to
            ' preinvoice or supplierinvoice. It holds the F001 counter for invoices, the L001
            ' counter for new supplier invoices, or str_updateid for supplier invoice updates. On
            ' paths that assign none of these it stays 0, and 0 is what gets written back.
            Dim meritkst As Integer = 0

            ' nextnr becomes the OrderNr of the Ord header and of every OrderLn row of the same
            ' invoice, read from the F006 counter. nextverserie holds the F038 value and is the
            ' step F006 is advanced by; for example F006 = 500 and F038 = 1 give OrderNr 500 and
            ' leave F006 at 501. If either row is missing, the variable keeps its default of 1.
            Dim nextnr As Integer = 1
            Dim nextverserie As Integer = 1

            ' Only the supplier invoice branch assigns amount; it is the signed total written to
            ' both BeloppVal and BeloppSek.
            Dim amount As Decimal

            ' Builds initials from the str_salesman field of rs2, not from str_data: the first
            ' character of the trimmed text plus the first character after its first space. For
            ' example 'Aaa Bbb' gives AB, 'Aaa' gives A, and 'Aaa Bbb Ccc' also gives AB, because
            ' only the first space counts. The result goes into the [User] column of Ord and
            ' LevFakt.
            Dim meritprefix As String = Left(Trim(rs2("str_salesman")), 1)
            If InStr(Trim(rs2("str_salesman")), " ", CompareMethod.Binary) > 0 Then
                meritprefix += Mid(Trim(rs2("str_salesman")), InStr(Trim(rs2("str_salesman")), " ", CompareMethod.Binary) + 1, 1)
            End If

            ' Dispatches on the object type; the log lines name 0 as customer, 1 as project, 2 as
            ' invoice and 3 as supplier invoice. Any other value writes nothing to the bookkeeping
            ' database but still reaches the writeback and completion steps below.
            Select Case rs2("int_objecttype")
                Case 0

                    If sync_debug Then Serilog.Log.Information("Entry type is CUSTOMER")

                    ' Only task 0 has a branch here, so a customer entry with any other int_task
                    ' writes nothing and is still marked completed.
                    Select Case rs2("int_task")

                        '*** TASK 1 = Update existing customer 
                        '*** TASK 0 = Register new customer
                        '**************************************************************************
                        Case 0

                            If sync_debug Then Serilog.Log.Information("Entry action is INSERT")

                            Dim kund_id As Integer = 1
                            ' The new customer Id is one more than the highest Id in Kund, or 1
                            ' when the table is empty and max returns DBNull. For example a
                            ' highest Id of 1041 gives 1042.
                            Dim rsx = New OleDbCommand("select max(Id) as maxid from Kund", connbl).ExecuteReader
                            If rsx.Read Then
                                If Not IsDBNull(rsx("maxid")) Then
                                    kund_id = rsx("maxid") + 1
                                End If
                            End If
                            rsx.Close()

                            ' Every text value passes through Left before quoting, so a value
                            ' longer than the limit used here is cut rather than rejected. The
                            ' limits are 15 characters for Orgnr, 40 for name, city and address
                            ' fields, 10 for Zip, 20 for the phone numbers and the price list, and
                            ' 80 for Email. Name takes str_assigner, YourRef takes
                            ' str_invoice_name, and Box takes the first invoice address line.
                            sql = "insert into Kund (" & vbNewLine & _
                            "Id, " & vbNewLine & _
                            "Orgnr, " & vbNewLine & _
                            "Name, " & vbNewLine & _
                            "YourRef, " & vbNewLine & _
                            "Box, " & vbNewLine & _
                            "Zip, " & vbNewLine & _
                            "City, " & vbNewLine & _
                            "Telephone, " & vbNewLine & _
                            "Prislista, " & vbNewLine & _
                            "Mobil, " & vbNewLine & _
                            "Telefax, " & vbNewLine & _
                            "Email " & vbNewLine & _
                            ") values (" & vbNewLine & _
                            "'" & toSQLstr(kund_id) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_corporateno", ""), 15)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_assigner", ""), 40)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_name", ""), 40)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_address1", ""), 40)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_postcode", ""), 10)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_city", ""), 40)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_phone", ""), 20)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_pricelist", ""), 20)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_mobile", ""), 20)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_fax", ""), 20)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_email", ""), 80)) & "'" & vbNewLine & _
                            ")"
                            sql_debugdata += sql

                            Dim cmdcust As OleDbCommand = New OleDbCommand(sql, connbl)
                            cmdcust.ExecuteNonQuery()

                            ' The new Kund Id is stored in int_writebackid of the external_sync
                            ' row whose id matches the id field of rs2. The generic writeback at
                            ' the end handles only types 2 and 3, so for customers this update is
                            ' the only one that carries the new number back.
                            Dim rsid As String = kund_id
                            query = New SqlClient.SqlCommand("update external_sync set int_writebackid = " & rsid & " where id = " & rs2("id"), conn3)
                            query.ExecuteNonQuery()

                    End Select

                Case 1

                    ' The start and end date literals are built once, before the task switch,
                    ' because both the insert and the full update use them.
                    If sync_debug Then Serilog.Log.Information("Entry type is PROJECT")

                    'export started/ended dates
                    Dim sqlstatus As Integer = 0
                    ' sqlstatus is 0 throughout and is written unquoted to Sparr in every project
                    ' statement.
                    Dim sqlstartdate As String = ""
                    Dim sqlenddate As String = ""
                    ' For Access each date is cut to 20 characters, any # inside it is removed,
                    ' and it is wrapped as #value#. An empty time_start therefore gives ##, which
                    ' is replaced by the keyword Null.
                    If dbtype = "Access" Then
                        sqlstartdate = "#" & Replace(toSQLstr(Left(nodeContent(rs2("str_data"), "time_start", ""), 20)), "#", "") & "#"
                        If sqlstartdate = "" Or sqlstartdate = "##" Then
                            sqlstartdate = "Null"
                        End If
                        sqlenddate = "#" & Replace(toSQLstr(Left(nodeContent(rs2("str_data"), "time_end", ""), 20)), "#", "") & "#"
                        If sqlenddate = "" Or sqlenddate = "##" Then
                            sqlenddate = "Null"
                        End If
                    Else
                        ' For SQL Server the value, cut to 20 characters, is written as a quoted
                        ' string, and the database does the date conversion.
                        sqlstartdate = "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "time_start", ""), 20)) & "'"
                        If sqlstartdate = "" Then
                            sqlstartdate = "null"
                        End If
                        sqlenddate = "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "time_end", ""), 20)) & "'"
                        If sqlenddate = "" Then
                            sqlenddate = "null"
                        End If
                    End If


                    '*** TASK 1 = Update existing project 
                    '*** TASK 0 = Register new project
                    '**************************************************************************
                    Select Case rs2("int_task")
                        ' A new project needs str_project, which becomes the Pt Id; without it the
                        ' entry is rejected with an exception that the outer Catch records.
                        Case 0
                            If nodeContent(rs2("str_data"), "str_project", "") = "" Then
                                Throw New Exception("Projekt måste ha ett projektnummer för att kunna exporteras")
                            End If
                            ' Status and Kategori are written empty and Prefix as '0'. KundId
                            ' comes from str_no (8 characters) and Kontaktperson from
                            ' str_invoice_name (80). Remarks takes str_comment uncut, the only
                            ' text field here without a Left limit. The dates and Sparr go in
                            ' unquoted because they already carry their own delimiters or are
                            ' numbers.
                            sql = "insert into Pt (" & vbNewLine & _
                            "Id, " & vbNewLine & _
                            "Name, " & vbNewLine & _
                            "Remarks, " & vbNewLine & _
                            "Status, " & vbNewLine & _
                            "Kategori, " & vbNewLine & _
                            "Prefix, " & vbNewLine & _
                            "KundId, " & vbNewLine & _
                            "Ansvarig, " & vbNewLine & _
                            "StartDatum, " & vbNewLine & _
                            "SlutDatum, " & vbNewLine & _
                            "Sparr, " & vbNewLine & _
                            "Kontaktperson " & vbNewLine & _
                            ") values (" & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_project", ""), 16)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_workingsite", ""), 40)) & "', " & vbNewLine & _
                            "'" & toSQLstr(nodeContent(rs2("str_data"), "str_comment", "")) & "', " & vbNewLine & _
                            "'', " & vbNewLine & _
                            "'', " & vbNewLine & _
                            "'0', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_no", ""), 8)) & "', " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_manager", ""), 40)) & "', " & vbNewLine & _
                            sqlstartdate & ", " & vbNewLine & _
                            sqlenddate & ", " & vbNewLine & _
                            sqlstatus & ", " & vbNewLine & _
                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_name", ""), 80)) & "'" & vbNewLine & _
                            ")"
                            sql_debugdata += sql

                            Dim cmddt = New OleDbCommand(sql, connbl)
                            cmddt.ExecuteNonQuery()

                        Case 1


                            ' An update that has a project number rewrites all project fields. The
                            ' row is located by str_updateid, so the Id itself is not changed:
                            ' with str_updateid P100 and str_project P200, row P100 gets the new
                            ' fields and keeps Id P100. Without a project number only Sparr is
                            ' reset to 0.
                            If nodeContent(rs2("str_data"), "str_project", "") <> "" Then

                                sql = "update Pt set " & vbNewLine & _
                                    "Name = '" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_workingsite", ""), 40)) & "', " & vbNewLine & _
                                    "Remarks = '" & toSQLstr(nodeContent(rs2("str_data"), "str_comment", "")) & "', " & vbNewLine & _
                                    "Status = '', " & vbNewLine & _
                                    "Kategori = '', " & vbNewLine & _
                                    "Prefix = '0', " & vbNewLine & _
                                    "KundId = '" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_no", ""), 8)) & "', " & vbNewLine & _
                                    "Ansvarig = '" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_manager", ""), 40)) & "', " & vbNewLine & _
                                    "StartDatum = " & sqlstartdate & ", " & vbNewLine & _
                                    "SlutDatum = " & sqlenddate & ", " & vbNewLine & _
                                    "Sparr = " & sqlstatus & ", " & vbNewLine & _
                                    "Kontaktperson = '" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_name", ""), 80)) & "' " & vbNewLine & _
                                    "where Id = '" & toSQLstr(rs2("str_updateid")) & "'"
                                sql_debugdata += sql

                                Dim cmddt = New OleDbCommand(sql, connbl)
                                cmddt.ExecuteNonQuery()
                            Else
                                sql = "update Pt set " & vbNewLine & _
                                    "Sparr = " & sqlstatus & " " & vbNewLine & _
                                    "where Id = '" & toSQLstr(rs2("str_updateid")) & "'"
                                sql_debugdata += sql
                                Dim cmddt = New OleDbCommand(sql, connbl)
                                cmddt.ExecuteNonQuery()
                            End If

                    End Select

                Case 2

                    If sync_debug Then Serilog.Log.Information("Entry type is INVOICE")

                    ' Only new invoices (task 0) are exported. For any other task nothing is
                    ' written here, and if int_writebackid is set, the writeback at the end sends
                    ' meritkst 0 to the preinvoice.
                    If rs2("int_task") = 0 Then

                        '*** get next invoice no. ***
                        Dim sqlselect As String = ""
                        ' Each counter access is wrapped so that a failure rethrows with the
                        ' failing SQL text in its message, and the outer Catch stores that
                        ' message. F038 is read first because its value is the step used when F006
                        ' is advanced.
                        Try
                            sqlselect = "select Par_long from Ftgpar where Id = 'F038'"
                            rs3bl = New OleDbCommand(sqlselect, connbl).ExecuteReader
                            If rs3bl.Read Then
                                nextverserie = rs3bl("Par_long")
                            End If
                            rs3bl.Close()
                        Catch ex As Exception
                            Throw New Exception("ERROR sql: " & sqlselect, ex)
                        End Try

                        Try
                            ' F006 is read before it is advanced, so nextnr is the current counter
                            ' value and the next invoice gets the one after it.
                            sqlselect = "select Par_long from Ftgpar where Id = 'F006'"
                            rs3bl = New OleDbCommand(sqlselect, connbl).ExecuteReader
                            If rs3bl.Read Then
                                nextnr = rs3bl("Par_long")
                            End If
                            rs3bl.Close()
                        Catch ex As Exception
                            Throw New Exception("ERROR sql: " & sqlselect, ex)
                        End Try
                        Try
                            ' Advances F006 by nextverserie, not by a fixed 1; the read above and
                            ' this update are separate statements.
                            sqlselect = "update Ftgpar set Par_long = Par_long + " & nextverserie & " where Id = 'F006'"
                            Dim cmdftgparupd As OleDbCommand = New OleDbCommand(sqlselect, connbl)
                            cmdftgparupd.ExecuteNonQuery()
                        Catch ex As Exception
                            Throw New Exception("ERROR sql: " & sqlselect, ex)
                        End Try

                        Try
                            ' F001 is read into meritkst before being incremented by 1, and that
                            ' pre-increment value becomes FaktNr on the Ord row and int_documentno
                            ' on the preinvoice. For example F001 = 7001 gives FaktNr 7001 and
                            ' leaves F001 at 7002.
                            sqlselect = "select Par_long from Ftgpar where Id = 'F001'"
                            rs3bl = New OleDbCommand(sqlselect, connbl).ExecuteReader
                            If rs3bl.Read Then
                                meritkst = rs3bl("Par_long")
                            End If
                            rs3bl.Close()
                        Catch ex As Exception
                            Throw New Exception("ERROR sql: " & sqlselect, ex)
                        End Try
                        Try
                            sqlselect = "update Ftgpar set Par_long = Par_long + 1 where Id = 'F001'"
                            Dim cmdftgparupd As OleDbCommand = New OleDbCommand(sqlselect, connbl)
                            cmdftgparupd.ExecuteNonQuery()
                        Catch ex As Exception
                            Throw New Exception("ERROR sql: " & sqlselect, ex)
                        End Try


                        ' ProdAkt1 to ProdAkt4 are ready-to-insert date literals: ProdAkt1 goes to
                        ' LevDatum, ProdAkt2 to FaktDatum, ProdAkt3 to FaktFfDatum and ProdAkt4 to
                        ' OrderDatum. Order_Opendate is a fixed 1900-01-01 placeholder for the
                        ' [Updated] column of Ord.
                        Dim ProdAkt1 As String = ""
                        Dim ProdAkt2 As String = ""
                        Dim ProdAkt3 As String = ""
                        Dim ProdAkt4 As String = ""
                        Dim Order_Opendate As String = ""

                        Dim FaktDatum As String = ""

                        Dim sql_temp1 As String = ""
                        Dim sql_temp2 As String = ""

                        ' The invoice date comes from time_date when that is present, otherwise
                        ' from the time_created field of rs2. FaktDatum holds the first 10
                        ' characters, sql_temp1 the full value, and sql_temp2 the date 30 days
                        ' later.
                        If nodeContent(rs2("str_data"), "time_date", "") <> "" Then
                            FaktDatum = toSQLstr(Left(nodeContent(rs2("str_data"), "time_date", vbNullChar), 10))
                            sql_temp1 = toSQLstr(nodeContent(rs2("str_data"), "time_date", vbNullChar))
                            ' DateAdd converts the text to a Date and adds 30 days. Left then
                            ' turns the result back into text in the current culture's date format
                            ' and keeps 10 characters. Text that DateAdd cannot read as a date
                            ' throws, and the entry ends in the outer Catch.
                            sql_temp2 = toSQLstr(Left(DateAdd(DateInterval.Day, 30, nodeContent(rs2("str_data"), "time_date", vbNullChar)), 10))
                        Else
                            FaktDatum = toSQLstr(Left(rs2("time_created"), 10))
                            sql_temp1 = toSQLstr(rs2("time_created"))
                            sql_temp2 = toSQLstr(Left(DateAdd(DateInterval.Day, 30, rs2("time_created")), 10))
                        End If
                        ' Access literals are built as #value# with any inner # removed, and an
                        ' empty value turns into ## and then Null; SQL Server literals are simply
                        ' quoted.
                        If dbtype = "Access" Then
                            ProdAkt1 = "#" & Replace(FaktDatum, "#", "") & "#"
                            If ProdAkt1 = "" Or ProdAkt1 = "##" Then
                                ProdAkt1 = "Null"
                            End If
                            ProdAkt2 = "#" & Replace(FaktDatum, "#", "") & "#"
                            If ProdAkt2 = "" Or ProdAkt2 = "##" Then
                                ProdAkt2 = "Null"
                            End If
                            ProdAkt3 = "#" & Replace(sql_temp2, "#", "") & "#"
                            If ProdAkt3 = "" Or ProdAkt3 = "##" Then
                                ProdAkt3 = "Null"
                            End If
                            ProdAkt4 = "#" & Replace(sql_temp1, "#", "") & "#"
                            If ProdAkt4 = "" Or ProdAkt4 = "##" Then
                                ProdAkt4 = "Null"
                            End If


                            Order_Opendate = "#1900-01-01#"

                        Else
                            ProdAkt1 = "'" & FaktDatum & "'"
                            If ProdAkt1 = "" Then
                                ProdAkt1 = "null"
                            End If
                            ProdAkt2 = "'" & FaktDatum & "'"
                            If ProdAkt2 = "" Then
                                ProdAkt2 = "null"
                            End If
                            ProdAkt3 = "'" & sql_temp2 & "'"
                            If ProdAkt3 = "" Then
                                ProdAkt3 = "null"
                            End If
                            ProdAkt4 = "'" & sql_temp1 & "'"
                            If ProdAkt4 = "" Then
                                ProdAkt4 = "null"
                            End If

                            Order_Opendate = "'1900-01-01'"

                        End If

                        ' The payment term defaults to 30 when str_paycond is empty. BetVillkor
                        ' gets the term cut to 3 characters, and BetVillkorText gets the term
                        ' followed by dagar netto. For example str_paycond 10 gives 10 and 10
                        ' dagar netto, and an empty value gives 30 and 30 dagar netto.
                        Dim DefaultPayConName As String = "30"

                        Dim AdressF1
                        Dim AdressF2
                        If nodeContent(rs2("str_data"), "str_paycond", "") = "" Then
                            AdressF1 = DefaultPayConName
                            AdressF2 = AdressF1 & " dagar netto"
                        Else
                            AdressF1 = toSQLstr(nodeContent(rs2("str_data"), "str_paycond", vbNullChar))
                            AdressF2 = AdressF1 & " dagar netto"
                        End If


                        Try
                            ' The values list matches this column list by position, so a column
                            ' added or removed on one side must be matched on the other. FaktNr
                            ' receives meritkst and [User] the salesman initials. MomsFritt takes
                            ' the int_buildservice value, and MomsSatsFrakt is 0 when
                            ' int_buildservice is 0 and 25 otherwise. KlarAttFakturera and Passed
                            ' are 1, [Currency] is SEK, DocumentRubrik is Faktura, and Typ and
                            ' OrderTyp are both 2. City is cut to 10 characters here, not the 40
                            ' used for Kund.
                            sql = "insert into Ord (" & vbNewLine & _
                            "OrderNr, " & vbNewLine & _
                            "Typ, " & vbNewLine & _
                            "KundId, " & vbNewLine & _
                            "[Name], " & vbNewLine & _
                            "Street, " & vbNewLine & _
                            "Box, " & vbNewLine & _
                            "Zip, " & vbNewLine & _
                            "City, " & vbNewLine & _
                            "CountryKod, " & vbNewLine & _
                            "[Language], " & vbNewLine & _
                            "DelNr, " & vbNewLine & _
                            "DelName, " & vbNewLine & _
                            "DelStreet, " & vbNewLine & _
                            "DelBox, " & vbNewLine & _
                            "DelZip, " & vbNewLine & _
                            "DelCity, " & vbNewLine & _
                            "OurRef, " & vbNewLine & _
                            "YourRef, " & vbNewLine & _
                            "Kst, " & vbNewLine & _
                            "Kb, " & vbNewLine & _
                            "Remark, " & vbNewLine & _
                            "TotRabProc, " & vbNewLine & _
                            "TotRabBel, " & vbNewLine & _
                            "BetVillkor, " & vbNewLine & _
                            "BetVillkorText, " & vbNewLine & _
                            "LevVillkor, " & vbNewLine & _
                            "LevVillkorText, " & vbNewLine & _
                            "LevSatt, " & vbNewLine & _
                            "LevSattText, " & vbNewLine & _
                            "OrderSummaNetto, " & vbNewLine & _
                            "OrderSummaBrutto, " & vbNewLine & _
                            "OrderMomsSumma, " & vbNewLine & _
                            "OrderTotal, " & vbNewLine & _
                            "TBProc, " & vbNewLine & _
                            "LevDatum, " & vbNewLine & _
                            "FaktNr, " & vbNewLine & _
                            "FaktDatum, " & vbNewLine & _
                            "FaktFfDatum, " & vbNewLine & _
                            "FaktStop, " & vbNewLine & _
                            "Bearbetas, " & vbNewLine & _
                            "RekNr, " & vbNewLine & _
                            "[Currency], " & vbNewLine & _
                            "Notering, " & vbNewLine & _
                            "DelCountry, " & vbNewLine & _
                            "Country, " & vbNewLine & _
                            "NextLine, " & vbNewLine & _
                            "MoneyPayed, " & vbNewLine & _
                            "MoneyGot, " & vbNewLine & _
                            "MoneyBack, " & vbNewLine & _
                            "[User], " & vbNewLine & _
                            "YourOrderNr, " & vbNewLine & _
                            "OrderDatum, " & vbNewLine & _
                            "OrderSummaInPris, " & vbNewLine & _
                            "TBBelopp, " & vbNewLine & _
                            "ExpAvgift, " & vbNewLine & _
                            "Vikt, " & vbNewLine & _
                            "Volym, " & vbNewLine & _
                            "Frakt, " & vbNewLine & _
                            "OresUtj, " & vbNewLine & _
                            "OrderSummaRader, " & vbNewLine & _
                            "Uppdaterad, " & vbNewLine & _
                            "FaUtskriven, " & vbNewLine & _
                            "FsUtskriven, " & vbNewLine & _
                            "ObUtskriven, " & vbNewLine & _
                            "KlarAttFakturera, " & vbNewLine & _
                            "MomsFritt, " & vbNewLine & _
                            "OrderTyp, " & vbNewLine & _
                            "RestorderText, " & vbNewLine & _
                            "DelLevererad, " & vbNewLine & _
                            "KvittoNr, " & vbNewLine & _
                            "DocumentRubrik, " & vbNewLine & _
                            "AvtalAntalFaktOmg, " & vbNewLine & _
                            "AvtalNextFaktOmg, " & vbNewLine & _
                            "AvtalMonthPerFaktOmg, " & vbNewLine & _
                            "AvtalNextPeriod, " & vbNewLine & _
                            "AvtalFreeMonth, " & vbNewLine & _
                            "AvtalKvm, " & vbNewLine & _
                            "PayKonto, " & vbNewLine & _
                            "OCR_Ref, " & vbNewLine & _
                            "OCR_Kronor, " & vbNewLine & _
                            "OCR_Ore, " & vbNewLine & _
                            "OCR_Check, " & vbNewLine & _
                            "Rta, " & vbNewLine & _
                            "MomsBelopp1, " & vbNewLine & _
                            "MomsBelopp2, " & vbNewLine & _
                            "MomsBelopp3, " & vbNewLine & _
                            "MomsBelopp4, " & vbNewLine & _
                            "MomsBelopp5, " & vbNewLine & _
                            "MomsBelopp6, " & vbNewLine & _
                            "BuMoms1, " & vbNewLine & _
                            "BuMoms2, " & vbNewLine & _
                            "BuMoms3, " & vbNewLine & _
                            "BuMoms4, " & vbNewLine & _
                            "BuMoms5, " & vbNewLine & _
                            "BuMoms6, " & vbNewLine & _
                            "Moms1Sek, " & vbNewLine & _
                            "Moms2Sek, " & vbNewLine & _
                            "Moms3Sek, " & vbNewLine & _
                            "Moms4Sek, " & vbNewLine & _
                            "Moms5Sek, " & vbNewLine & _
                            "Moms6Sek, " & vbNewLine & _
                            "MomsTotSek, " & vbNewLine & _
                            "[Exchange], " & vbNewLine & _
                            "AvtalPeriod, " & vbNewLine & _
                            "AvtalPeriodT, " & vbNewLine & _
                            "AvtalNr, " & vbNewLine & _
                            "Kampanj, " & vbNewLine & _
                            "OrderSummaRaderInklMoms, " & vbNewLine & _
                            "DelRef, " & vbNewLine & _
                            "MomsSatsFrakt, " & vbNewLine & _
                            "Seller, " & vbNewLine & _
                            "[Updated], " & vbNewLine & _
                            "UpdatedBy, " & vbNewLine & _
                            "KundId2, " & vbNewLine & _
                            "JournalNo, " & vbNewLine & _
                            "Selected_User, " & vbNewLine & _
                            "ByEmail, " & vbNewLine & _
                            "Avdelning, " & vbNewLine & _
                            "FromOffertNr, " & vbNewLine & _
                            "ExporteradFaktura, " & vbNewLine & _
                            "ExporteraFaktura, " & vbNewLine & _
                            "Cur_Value, " & vbNewLine & _
                            "SentToMobile, " & vbNewLine & _
                            "BuMoms0, " & vbNewLine & _
                            "Ursprung, " & vbNewLine & _
                            "Levtyp, " & vbNewLine & _
                            "Passed, " & vbNewLine & _
                            "ProdGrSumma1, " & vbNewLine & _
                            "ProdGrSumma2, " & vbNewLine & _
                            "ProdGrSumma3, " & vbNewLine & _
                            "MomsBelopp7, " & vbNewLine & _
                            "Frakttyp, " & vbNewLine & _
                            "KolliId, " & vbNewLine & _
                            "autogiro_periodkod, " & vbNewLine & _
                            "RotRutSumma, " & vbNewLine & _
                            "Pt " & vbNewLine & _
                            ") values (" & vbNewLine & _
                                "" & nextnr & ", " & vbNewLine & _
                                "2, " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_no", ""), 8)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_assigner", ""), 40)) & "', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_address1", ""), 40)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_postcode", ""), 10)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_city", ""), 10)) & "', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_workingsite", ""), 40)) & "', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_city", ""), 40)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_salesman", ""), 40)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoice_name", ""), 40)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_profitcentre", ""), 8)) & "', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'" & toSQLstr(Left(AdressF1, 3)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(AdressF2, 40)) & "', " & vbNewLine & _
                                "'0', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'0', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "" & ProdAkt1 & ", " & vbNewLine & _
                                meritkst & ", " & vbNewLine & _
                                "" & ProdAkt2 & ", " & vbNewLine & _
                                "" & ProdAkt3 & ", " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'SEK', " & vbNewLine & _
                                "'" & toSQLstr(nodeContent(rs2("str_data"), "str_ordertext", "")) & "', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'" & toSQLstr(meritprefix) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_invoicemarking", ""), 20)) & "', " & vbNewLine & _
                                "" & ProdAkt4 & ", " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "1, " & vbNewLine & _
                                toSQLint(nodeContent(rs2("str_data"), "int_buildservice", "0")) & ", " & vbNewLine & _
                                "2, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'Faktura', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "1, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                inlineIf(nodeContent(rs2("str_data"), "int_buildservice", "0") = "0", 0, 25) & ", " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "" & Order_Opendate & ", " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "1, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "1, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_project", ""), 16)) & "' " & vbNewLine & _
                                ")"

                            sql_debugdata += sql

                            Dim cmdivoice As OleDbCommand = New OleDbCommand(sql, connbl)
                            cmdivoice.ExecuteNonQuery()
                        Catch ex As Exception
                            ' When this fails, the message carries the whole Ord statement; the
                            ' F006 and F001 counters have already been advanced by then.
                            Throw New Exception("ERROR sql: " & sql, ex)
                        End Try

                        ' occurrences counts the <row> tags in str_data, and each j from 0 to that
                        ' count minus 1 addresses one row through the row[j] path.
                        Dim occurrences_num = occurrences(rs2("str_data"), "<row>")
                        Dim numoflinerows As Integer = 0
                        For j As Object = 0 To occurrences_num - 1
                            ' A row is exported only when its ordertext lookup comes back as the
                            ' vbNullChar fallback; rows for which ordertext yields a value are
                            ' skipped. numoflinerows counts only exported rows, so RadNr runs 1,
                            ' 2, 3 without gaps. With three rows where the middle one has
                            ' ordertext, the first gets RadNr 1 and the third RadNr 2.
                            If nodeContent(rs2("str_data"), "row[" & j & "]/ordertext", vbNullChar) = vbNullChar Then
                                numoflinerows += 1
                                ' FakTyp and FakTypD both reuse ProdAkt4, the full invoice
                                ' timestamp, as RegDatum and [Updated] on the line.
                                Dim FakTyp As String = ProdAkt4
                                Dim FakTypD As String = ProdAkt4
                                ' DatumFrom and DatumTom get the 1900-01-01 placeholder in the
                                ' syntax of the current database.
                                Dim DateFrom = IIf(dbtype = "Access", "#1900-01-01#", "'1900-01-01'")
                                Dim DateTo = IIf(dbtype = "Access", "#1900-01-01#", "'1900-01-01'")

                                Try
                                    ' Matched by position like the header insert. BestAntal and
                                    ' LevAntal both take dec_quantity, PrisNetto and PrisBrutto
                                    ' both take dec_pricesum, and aPris takes dec_price. MomsKod
                                    ' is 1 when int_buildservice is 0 and 0 otherwise. A row whose
                                    ' str_type_of_row is T gets empty Kst and Konto. Other rows
                                    ' get the invoice profit centre in Kst, and as Konto either
                                    ' Parameter3 when int_buildservice is 0 or Parameter4
                                    ' otherwise.
                                    sql = "insert into OrderLn (" & vbNewLine & _
                                        "OrderNr, " & vbNewLine & _
                                        "RadNr, " & vbNewLine & _
                                        "ProdNr, " & vbNewLine & _
                                        "Beskr, " & vbNewLine & _
                                        "MomsKod, " & vbNewLine & _
                                        "Kb, " & vbNewLine & _
                                        "Kst, " & vbNewLine & _
                                        "UtskOe, " & vbNewLine & _
                                        "UtskFs, " & vbNewLine & _
                                        "BestAntal, " & vbNewLine & _
                                        "LevAntal, " & vbNewLine & _
                                        "LevAntalTot, " & vbNewLine & _
                                        "RestAntal, " & vbNewLine & _
                                        "PrisTotalInklMoms, " & vbNewLine & _
                                        "RabattProc, " & vbNewLine & _
                                        "RabattBelopp, " & vbNewLine & _
                                        "RegDatum, " & vbNewLine & _
                                        "Enhet, " & vbNewLine & _
                                        "Vikt, " & vbNewLine & _
                                        "Volym, " & vbNewLine & _
                                        "[Currency], " & vbNewLine & _
                                        "aPris, " & vbNewLine & _
                                        "[Typ], " & vbNewLine & _
                                        "PrisNetto, " & vbNewLine & _
                                        "PrisBrutto, " & vbNewLine & _
                                        "PrisMoms, " & vbNewLine & _
                                        "TBBelopp, " & vbNewLine & _
                                        "PrisIn, " & vbNewLine & _
                                        "TBProc, " & vbNewLine & _
                                        "aPrisInklMoms, " & vbNewLine & _
                                        "AnstId, " & vbNewLine & _
                                        "Konto, " & vbNewLine & _
                                        "Remark, " & vbNewLine & _
                                        "LineType, " & vbNewLine & _
                                        "LeveransDatum, " & vbNewLine & _
                                        "[Updated], " & vbNewLine & _
                                        "UpdatedBy, " & vbNewLine & _
                                        "Lagerplats, " & vbNewLine & _
                                        "SupressOnInvoice, " & vbNewLine & _
                                        "DatumFrom, " & vbNewLine & _
                                        "DatumTom, " & vbNewLine & _
                                        "Pt " & vbNewLine & _
                                        ") values (" & vbNewLine & _
                                            "" & nextnr & ", " & vbNewLine & _
                                            "" & numoflinerows & ", " & vbNewLine & _
                                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "row[" & j & "]/str_imported_articleno", ""), 18)) & "', " & vbNewLine & _
                                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "row[" & j & "]/str_name", ""), 80)) & "', " & vbNewLine & _
                                            inlineIf(nodeContent(rs2("str_data"), "int_buildservice", "0") = "0", 1, 0) & ", " & vbNewLine & _
                                            "'', " & vbNewLine & _
                                            "'" & inlineIf(nodeContent(rs2("str_data"), "row[" & j & "]/str_type_of_row", "") = "T", "", toSQLstr(Left(nodeContent(rs2("str_data"), "str_profitcentre", ""), 8))) & "', " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            toSQLdec(nodeContent(rs2("str_data"), "row[" & j & "]/dec_quantity", "")) & ", " & vbNewLine & _
                                            toSQLdec(nodeContent(rs2("str_data"), "row[" & j & "]/dec_quantity", "")) & ", " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            toSQLdec(nodeContent(rs2("str_data"), "row[" & j & "]/dec_discount", "")) & ", " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "" & FakTyp & ", " & vbNewLine & _
                                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "row[" & j & "]/str_unit", ""), 10)) & "', " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "'SEK', " & vbNewLine & _
                                            toSQLdec(nodeContent(rs2("str_data"), "row[" & j & "]/dec_price", "0")) & ", " & vbNewLine & _
                                            "2, " & vbNewLine & _
                                            toSQLdec(nodeContent(rs2("str_data"), "row[" & j & "]/dec_pricesum", "0")) & ", " & vbNewLine & _
                                            toSQLdec(nodeContent(rs2("str_data"), "row[" & j & "]/dec_pricesum", "0")) & ", " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "'', " & vbNewLine & _
                                            "'" & inlineIf(nodeContent(rs2("str_data"), "row[" & j & "]/str_type_of_row", "") = "T", "", inlineIf(nodeContent(rs2("str_data"), "int_buildservice", "0") = "0", __global__externalSyncConfig.Parameter3, __global__externalSyncConfig.Parameter4)) & "', " & vbNewLine & _
                                            "'', " & vbNewLine & _
                                            "'', " & vbNewLine & _
                                            "'', " & vbNewLine & _
                                            "" & FakTypD & ", " & vbNewLine & _
                                            "'1', " & vbNewLine & _
                                            "'', " & vbNewLine & _
                                            "0, " & vbNewLine & _
                                            "" & DateFrom & ", " & vbNewLine & _
                                            "" & DateTo & ", " & vbNewLine & _
                                            "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_project", ""), 16)) & "' " & vbNewLine & _
                                            ")"

                                    sql_debugdata = sql_debugdata & vbNewLine & vbNewLine & sql

                                    Dim cmdivoicerow As OleDbCommand = New OleDbCommand(sql, connbl)
                                    cmdivoicerow.ExecuteNonQuery()
                                Catch ex As Exception
                                    ' When a line fails, the Ord header and any earlier lines stay
                                    ' in place, and the message carries that line's statement.
                                    Throw New Exception("ERROR sql: " & sql, ex)
                                End Try

                            End If
                        Next


                    End If

                Case 3

                    If sync_debug Then Serilog.Log.Information("Entry type is SUPPLIERINVOICE")

                    Dim task = rs2("int_task")
                    Dim isUpdate As Boolean = False
                    ' exportAll is on when Parameter5 is 1. isUpdate is true only when exportAll
                    ' is on and the task is not 0; without exportAll it stays False even for
                    ' updates.
                    Dim exportAll As Boolean = __global__externalSyncConfig.Parameter5 = "1"
                    If exportAll And task <> 0 Then
                        isUpdate = True
                    End If

                    ' Decides whether the invoice is exported at all. Status 3 exports whatever
                    ' the task; exportAll with task 0 exports at any status; exportAll with task 1
                    ' and a status other than 3 exports nothing; without exportAll only status 3
                    ' exports. When nothing is exported, the writeback at the end still runs, with
                    ' meritkst 0.
                    If toSQLint(nodeContent(rs2("str_data"), "int_status", vbNullChar)) = 3 Or (exportAll And Not isUpdate) Then

                        ' The number stored as FaktNr and used in the duplicate check is
                        ' str_organisation_number when that is not blank; str_invoice_number is
                        ' only the fallback.
                        Dim invoiceno = nodeContent(rs2("str_data"), "str_organisation_number", "")
                        If Trim(invoiceno) = "" Then
                            invoiceno = nodeContent(rs2("str_data"), "str_invoice_number", "")
                        End If

                        ' Unless int_ignore_check_invnr is 1, a LevFakt row with the same LevId
                        ' (trimmed supplier number, 8 characters) and FaktNr (trimmed invoice
                        ' number, 30 characters) blocks the export. A new entry is always blocked
                        ' by a match. An update is blocked only when the match's LopNr differs
                        ' from str_updateid when both are compared as text. For example, with
                        ' str_updateid 1234, a match with LopNr 1234 passes, while LopNr 1200
                        ' raises the exception. Only the first matching row is checked.
                        If nodeContent(rs2("str_data"), "int_ignore_check_invnr", "") <> "1" Then
                            Dim rsdup As OleDbDataReader = New OleDbCommand("select LopNr from LevFakt where LevId = '" & toSQLstr(Left(Trim(nodeContent(rs2("str_data"), "str_supplier_number", "")), 8)) & "' and FaktNr = '" & toSQLstr(Left(Trim(invoiceno), 30)) & "'", connbl).ExecuteReader
                            If rsdup.Read Then
                                Dim lopnr As Integer = rsdup("LopNr")
                                If IsDBNull(lopnr) Then
                                    lopnr = 0
                                End If
                                If rs2("int_task") = 0 Or CStr(lopnr) <> CStr(rs2("str_updateid")) Then
                                    rsdup.Close()
                                    Throw New Exception("Det finns redan en leverantörsfaktura från samma leverantör med samma fakturanummer.")
                                End If
                            End If
                            rsdup.Close()
                        End If

                        Dim sqlprodloc As String = ""
                        Dim sqlprodloc2 As String = ""
                        Dim dimensiontype As String = "profitcenter"
                        ' Parameter2 = 1 routes the profit centre to the Kb column (costobject)
                        ' instead of Kst, and the other column is written empty. The header value
                        ' is used for LevFakt and is replaced per row in the SubTr loop.
                        If __global__externalSyncConfig.Parameter2 = "1" Then
                            dimensiontype = "costobject"
                        End If
                        If dimensiontype = "profitcenter" Then
                            sqlprodloc = nodeContent(rs2("str_data"), "str_profit_centre", vbNullChar)
                        Else
                            sqlprodloc2 = nodeContent(rs2("str_data"), "str_profit_centre", vbNullChar)
                        End If

                        Dim FaktDatum As String = ""
                        Dim FaktFFD As String = ""
                        ' Invoice and due dates follow the same literal rules as elsewhere: for
                        ' Access #value# with inner # stripped and Null when empty, for SQL Server
                        ' a quoted string. These dates are not cut to a length.
                        If dbtype = "Access" Then
                            FaktDatum = "#" & Replace(toSQLstr(nodeContent(rs2("str_data"), "str_invoice_date", "")), "#", "") & "#"
                            If FaktDatum = "" Or FaktDatum = "##" Then
                                FaktDatum = "Null"
                            End If
                            FaktFFD = "#" & Replace(toSQLstr(nodeContent(rs2("str_data"), "str_due_date", "")), "#", "") & "#"
                            If FaktFFD = "" Or FaktFFD = "##" Then
                                FaktFFD = "Null"
                            End If
                        Else
                            FaktDatum = "'" & toSQLstr(nodeContent(rs2("str_data"), "str_invoice_date", "")) & "'"
                            If FaktDatum = "" Then
                                FaktDatum = "null"
                            End If
                            FaktFFD = "'" & toSQLstr(nodeContent(rs2("str_data"), "str_due_date", "")) & "'"
                            If FaktFFD = "" Then
                                FaktFFD = "null"
                            End If
                        End If

                        ' The total is made positive and then negated when str_type_of_invoice is
                        ' K, so the sign in dec_total does not matter: 500 and -500 both give 500
                        ' normally and -500 for type K. A dec_total that CDec cannot convert
                        ' throws, and the entry ends in the outer Catch.
                        amount = Math.Abs(CDec(nodeContent(rs2("str_data"), "dec_total", "")))
                        If CStr(nodeContent(rs2("str_data"), "str_type_of_invoice", "")) = "K" Then
                            amount = -1 * amount
                        End If

                        ' LastBetDatum, VerDatum and AttestVerDatum are fixed 1900-01-01
                        ' placeholders in the current dialect.
                        Dim LastBetDatum As String = IIf(dbtype = "Access", "#1900-01-01#", "'1900-01-01'")
                        Dim VerDatum As String = IIf(dbtype = "Access", "#1900-01-01#", "'1900-01-01'")
                        Dim AttestVerDatum As String = IIf(dbtype = "Access", "#1900-01-01#", "'1900-01-01'")

                        Select Case task
                            Case 0

                                '*** get next invoice no. ***
                                Dim rsx As OleDbDataReader = New OleDbCommand("select max(Id) as maxid from LevFakt", connbl).ExecuteReader
                                ' A new supplier invoice gets Id max(Id)+1 from LevFakt, or keeps
                                ' 1 when the table is empty. Its LopNr is the L001 counter value
                                ' before the increment. For example L001 = 1234 gives LopNr 1234,
                                ' leaves L001 at 1235, and 1234 is what the writeback sends as
                                ' int_documentno.
                                If rsx.Read Then
                                    If Not IsDBNull(rsx("maxid")) Then
                                        meritid = rsx("maxid") + 1
                                    End If
                                End If
                                rsx.Close()
                                rsx = New OleDbCommand("select Par_long from Ftgpar where Id = 'L001'", connbl).ExecuteReader
                                If rsx.Read Then
                                    meritkst = rsx("Par_long")
                                End If
                                rsx.Close()
                                Dim cmdftgparupd As OleDbCommand = New OleDbCommand("update Ftgpar set Par_long = Par_long + 1 where Id = 'L001'", connbl)
                                cmdftgparupd.ExecuteNonQuery()


                                ' Matched by position against the column list. Attesterad is 1
                                ' when int_status is 3 or exportAll is on. Kst and Kb take the
                                ' header dimension cut to 6 characters, and LopNr takes meritkst.
                                ' When version compares as text at or above 2017.2,
                                ' PausaUppdatering is added to the column list and 0 to the
                                ' values. The two IIf calls test the same condition and must stay
                                ' in step, or the counts stop matching.
                                sql = "insert into LevFakt (" & vbNewLine & _
                                "Id, " & vbNewLine & _
                                "LevId, " & vbNewLine & _
                                "FaktDatum, " & vbNewLine & _
                                "FfDatum, " & vbNewLine & _
                                "BeloppVal, " & vbNewLine & _
                                "BeloppSek, " & vbNewLine & _
                                "BetaltVal, " & vbNewLine & _
                                "BetaltSek, " & vbNewLine & _
                                "Valuta, " & vbNewLine & _
                                "Attestkod, " & vbNewLine & _
                                "BetSparr, " & vbNewLine & _
                                "[User], " & vbNewLine & _
                                "Attesterad, " & vbNewLine & _
                                "Betald, " & vbNewLine & _
                                "Uppdaterad, " & vbNewLine & _
                                "LastBetDatum, " & vbNewLine & _
                                "ExternBevakning, " & vbNewLine & _
                                "LopNr, " & vbNewLine & _
                                "FaktNr, " & vbNewLine & _
                                "Kst, " & vbNewLine & _
                                "Kb, " & vbNewLine & _
                                "VerSerie, " & vbNewLine & _
                                "VerNo, " & vbNewLine & _
                                "VerDatum, " & vbNewLine & _
                                "JournalNo, " & vbNewLine & _
                                "BetalTyp, " & vbNewLine & _
                                "AttestVerSerie, " & vbNewLine & _
                                "AttestVerNo, " & vbNewLine & _
                                "AttestVerDatum, " & vbNewLine & _
                                "AttestJournalNo, " & vbNewLine & _
                                "AttestkonteringGjord, " & vbNewLine & _
                                "VerTrId, " & vbNewLine & _
                                "Kommentar, " & vbNewLine & _
                                "Pt " & vbNewLine & _
                                IIf(version >= "2017.2", ", PausaUppdatering", "") & _
                                ") values (" & vbNewLine & _
                                meritid & ", " & vbNewLine & _
                                "'" & toSQLstr(Left(Trim(nodeContent(rs2("str_data"), "str_supplier_number", "")), 8)) & "', " & vbNewLine & _
                                "" & FaktDatum & ", " & vbNewLine & _
                                "" & FaktFFD & ", " & vbNewLine & _
                                "" & toSQLdec(amount) & ", " & vbNewLine & _
                                "" & toSQLdec(amount) & ", " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_currency_code", ""), 3)) & "', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'" & toSQLstr(meritprefix) & "', " & vbNewLine & _
                                inlineIf(nodeContent(rs2("str_data"), "int_status", vbNullChar) = "3" Or exportAll, "1", "0") & ", " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "" & LastBetDatum & ", " & vbNewLine & _
                                "0, " & vbNewLine & _
                                meritkst & ", " & vbNewLine & _
                                "'" & toSQLstr(Left(Trim(invoiceno), 30)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(sqlprodloc, 6)) & "', " & vbNewLine & _
                                "'" & toSQLstr(Left(sqlprodloc2, 6)) & "', " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "" & VerDatum & ", " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "" & AttestVerDatum & ", " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "0, " & vbNewLine & _
                                "'', " & vbNewLine & _
                                "'' " & vbNewLine & _
                                IIf(version >= "2017.2", ", 0", "") & _
                                ")"
                                sql_debugdata += sql

                                Dim sqlivoice As OleDbCommand = New OleDbCommand(sql, connbl)
                                sqlivoice.ExecuteNonQuery()

                            Case 1
                                ' For an update, str_updateid holds the LopNr. It becomes
                                ' meritkst, which is later written back as the document number,
                                ' and it is used to look up the LevFakt Id. A LopNr with no
                                ' LevFakt row stops the entry with an exception.
                                meritkst = rs2("str_updateid")

                                Dim rsx As OleDbDataReader = New OleDbCommand("select Id from LevFakt where LopNr = " & toSQLint(meritkst), connbl).ExecuteReader
                                If rsx.Read Then
                                    meritid = rsx("Id")
                                Else
                                    rsx.Close()
                                    Throw New Exception("Leverantörsfakturan med löpnummer " & meritkst & " finns inte i bokföringen.")
                                End If
                                rsx.Close()

                                ' Status 4 leaves the header untouched; any other status
                                ' overwrites the header fields. Here Attesterad follows int_status
                                ' 3 only, not exportAll as in the insert.
                                If nodeContent(rs2("str_data"), "int_status", vbNullChar) <> "4" Then
                                    sql = "update LevFakt set " & vbNewLine & _
                                        "LevId = '" & toSQLstr(Left(Trim(nodeContent(rs2("str_data"), "str_supplier_number", "")), 8)) & "', " & vbNewLine & _
                                        "FaktNr = '" & toSQLstr(Left(Trim(invoiceno), 30)) & "', " & vbNewLine & _
                                        "FaktDatum = " & FaktDatum & ", " & vbNewLine & _
                                        "FfDatum = " & FaktFFD & ", " & vbNewLine & _
                                        "Valuta = '" & toSQLstr(Left(nodeContent(rs2("str_data"), "str_currency_code", ""), 3)) & "', " & vbNewLine & _
                                        "BeloppSek = " & toSQLdec(amount) & ", " & vbNewLine & _
                                        "BeloppVal = " & toSQLdec(amount) & ", " & vbNewLine & _
                                        "Attesterad = " & inlineIf(nodeContent(rs2("str_data"), "int_status", "") = "3", "1", "0") & ", " & vbNewLine & _
                                        "Kst = '" & toSQLstr(Left(sqlprodloc, 6)) & "', " & vbNewLine & _
                                        "Kb = '" & toSQLstr(Left(sqlprodloc2, 6)) & "' " & vbNewLine & _
                                        "where Id = " & meritid
                                    sql_debugdata += sql

                                    Dim cmdivoice As OleDbCommand = New OleDbCommand(sql, connbl)
                                    cmdivoice.ExecuteNonQuery()
                                End If
                        End Select

                        ' Rows are skipped entirely for status 4, the same condition that guards
                        ' the header update above.
                        If nodeContent(rs2("str_data"), "int_status", vbNullChar) <> "4" Then
                            Dim rows = occurrences(rs2("str_data"), "<row>")
                            ' PeriodiseringStartDate is null on Access and the 1900-01-01
                            ' placeholder on SQL Server.
                            Dim periodStart = IIf(dbtype = "Access", "null", "'1900-01-01'")

                            For j As Object = 0 To rows - 1
                                ' A row is inserted when its own int_insertspcs is 1, when the
                                ' invoice status is 3, or when exportAll is on; in the latter two
                                ' cases every row goes in.
                                If nodeContent(rs2("str_data"), "row[" & j & "]/int_insertspcs", "") = "1" Or nodeContent(rs2("str_data"), "int_status", vbNullChar) = "3" Or exportAll Then

                                    Dim dec_amount = nodeContent(rs2("str_data"), "row[" & j & "]/dec_amount", "0")
                                    Dim str_project = nodeContent(rs2("str_data"), "row[" & j & "]/str_project", "")
                                    If dimensiontype = "profitcenter" Then
                                        ' The row's own str_profit_centre, with an empty fallback,
                                        ' replaces the header value, so a row without one gets an
                                        ' empty Kst or Kb rather than the header's centre.
                                        sqlprodloc = nodeContent(rs2("str_data"), "row[" & j & "]/str_profit_centre", "")
                                    Else
                                        sqlprodloc2 = nodeContent(rs2("str_data"), "row[" & j & "]/str_profit_centre", "")
                                    End If

                                    sql = "insert into SubTr (" & vbNewLine & _
                                        "Id, " & vbNewLine & _
                                        "BatchId, " & vbNewLine & _
                                        "Kto, " & vbNewLine & _
                                        "Kst, " & vbNewLine & _
                                        "Kb, " & vbNewLine & _
                                        "Belopp, " & vbNewLine & _
                                        "Antal, " & vbNewLine & _
                                        "[Text], " & vbNewLine & _
                                        "Upd, " & vbNewLine & _
                                        "Ursprung, " & vbNewLine & _
                                        "Lock, " & vbNewLine & _
                                        "BokOrderId, " & vbNewLine & _
                                        "KeepTrans, " & vbNewLine & _
                                        "Line, " & vbNewLine & _
                                        "Extra, " & vbNewLine & _
                                        "PeriodiseringKto, " & vbNewLine & _
                                        "PeriodiseringBelopp, " & vbNewLine & _
                                        "PeriodiseringMonths, " & vbNewLine & _
                                        "PeriodiseringStartDate, " & vbNewLine & _
                                        "PeriodiseringText, " & vbNewLine & _
                                        "PeriodiseringKst, " & vbNewLine & _
                                        "PeriodiseringKb, " & vbNewLine & _
                                        "PeriodiseringPt, " & vbNewLine & _
                                        "SortId, " & vbNewLine & _
                                        "Pt " & vbNewLine & _
                                        ") values (" & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        "" & meritid & ", " & vbNewLine & _
                                        "'" & toSQLstr(nodeContent(rs2("str_data"), "row[" & j & "]/str_account_number", "")) & "', " & vbNewLine & _
                                        "'" & toSQLstr(Left(sqlprodloc, 6)) & "', " & vbNewLine & _
                                        "'" & toSQLstr(Left(sqlprodloc2, 6)) & "', " & vbNewLine & _
                                        toSQLdec(dec_amount) & ", " & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        "'" & toSQLstr(Left("[" & meritkst & "] " & Trim(nodeContent(rs2("str_data"), "str_supplier_name", "")), 40)) & "', " & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        "'L', " & vbNewLine & _
                                        toSQLint(nodeContent(rs2("str_data"), "row[" & j & "]/int_locked", "0")) & ", " & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        (j + 1) & ", " & vbNewLine & _
                                        "'', " & vbNewLine & _
                                        "'', " & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        "" & periodStart & ", " & vbNewLine & _
                                        "'', " & vbNewLine & _
                                        "'', " & vbNewLine & _
                                        "'', " & vbNewLine & _
                                        "'', " & vbNewLine & _
                                        "0, " & vbNewLine & _
                                        "'" & toSQLstr(str_project) & "' " & vbNewLine & _
                                        ")"
                                    sql_debugdata = sql_debugdata & vbNewLine & vbNewLine & sql

                                    Dim cmdivoicerow As OleDbCommand = New OleDbCommand(sql, connbl)
                                    cmdivoicerow.ExecuteNonQuery()
                                End If
                            Next

                        End If

                    End If

            End Select

            ' The writeback runs only for entries that have int_writebackid, and only for invoices
            ' and supplier invoices. It stamps meritkst as the document number and clears any
            ' earlier export error.
            If Not IsDBNull(rs2("int_writebackid")) Then
                Select Case rs2("int_objecttype")
                    Case 2
                        Log.Information("Setting invoice number " & meritkst & " on preinvoice with id " & rs2("int_writebackid"))
                        ' int_documentno gets the F001 value read for this invoice; for an invoice
                        ' entry with a task other than 0, meritkst is still 0 here.
                        query = New SqlClient.SqlCommand("update preinvoice set int_documentno = " & meritkst & ", " & "str_exporterror = '' " & "where id = " & rs2("int_writebackid"), conn3)
                        query.ExecuteNonQuery()
                    Case 3
                        Log.Information("Setting document number " & meritkst & ", empty error on supplierinvoice with id " & rs2("int_writebackid"))
                        ' A supplier invoice exported with status 3 also gets int_status 3 set on
                        ' the source record; other statuses leave it as it is.
                        If nodeContent(rs2("str_data"), "int_status", vbNullChar) = "3" Then
                            query = New SqlClient.SqlCommand("update supplierinvoice set int_status = 3, int_documentno = " & meritkst & ", " & "str_exporterror = '' " & "where id = " & rs2("int_writebackid"), conn3)
                        Else
                            query = New SqlClient.SqlCommand("update supplierinvoice set int_documentno = " & meritkst & ", " & "str_exporterror = '' " & "where id = " & rs2("int_writebackid"), conn3)
                        End If
                        query.ExecuteNonQuery()
                End Select
            End If

            ' The bookkeeping connection is closed before the completion update, which goes
            ' through conn3.
            closeblconnection(connbl)

            Log.Information("Completed processing external_sync.id: " & id)
            ' time_completed is set from getdate() only after every statement above has succeeded,
            ' and the collected SQL is stored with it. A failure anywhere leaves time_completed
            ' unset and fills str_error instead.
            Dim sql2 As String = "update external_sync set time_completed = getdate(), str_debugdata = '" & toSQLstr(sql_debugdata) & "' where id = " & id
            query = New SqlClient.SqlCommand(sql2, conn3)
            query.ExecuteNonQuery()

            If sync_debug Then Serilog.Log.Information("Completed processEntry")

        Catch ex As Exception
            ' Logs the exception, then stores Err.Description, the message of the caught
            ' exception, on the external_sync row. For the wrapped counter and insert failures,
            ' that message starts with ERROR sql: followed by the statement.
            Serilog.Log.Error(ex, "Aborted processing external_sync.id: " & id)
            Try
                query = New SqlClient.SqlCommand("update external_sync set str_error = '" & toSQLstr(Err.Description) & "', str_debugdata = '" & toSQLstr(sql_debugdata) & "' " & "where id = " & id, conn3)
                query.ExecuteNonQuery()

                '*** Register export error 
                If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 2 Then
                    ' The error text stored on preinvoice and supplierinvoice is cut to 255
                    ' characters.
                    Log.Information("Setting exporterror on preinvoice with id " & rs2("int_writebackid"))
                    query = New SqlClient.SqlCommand("update preinvoice set str_exporterror = '" & toSQLstr(Left(Err.Description, 255)) & "' where id = " & rs2("int_writebackid"), conn3)
                    query.ExecuteNonQuery()
                End If

                If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 3 Then
                    Log.Information("Setting exporterror and status on supplierinvoice with id " & rs2("int_writebackid"))
                    ' Besides storing the error, the supplier invoice status is moved back: 2 with
                    ' no document number becomes 1, and 3 becomes 6. Anything else stays, so
                    ' status 2 with int_documentno 55 remains 2.
                    query = New SqlClient.SqlCommand("update supplierinvoice set str_exporterror = '" & toSQLstr(Left(Err.Description, 255)) & "', int_status = " &
                                                     "(case when int_status = 2 and isnull(int_documentno, 0) = 0 then 1 " &
                                                     "when int_status = 3 then 6 else int_status end) where id = " & rs2("int_writebackid"), conn3)
                    query.ExecuteNonQuery()
                End If
            Catch ex2 As Exception

                ' A failure while recording the error is only logged; the original exception is
                ' not rethrown, and closeblconnection below still runs.
                Serilog.Log.Error(ex2, ex2.ToString())
            End Try
            ' Releases connbl on the failure path as well, and is reached even when
            ' openblconnection itself threw.
            closeblconnection(connbl)
        End Try
    End Sub

End Module

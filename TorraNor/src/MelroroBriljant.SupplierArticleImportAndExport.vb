' Pulls suppliers and articles from a Briljant data source over OLE DB into this company's SQL
' Server tables, and pushes queued external_sync entries back out. Each import opens the Briljant
' connection named by Parameter1 and streams one Briljant table through a reader. For each row it
' updates the matching local row by number and falls back to an insert when nothing matched. An
' int_status of 2 marks a resync, which widens what gets rewritten. The routines share
' module-level connections and readers: conn2 carries the data statements, conn3 stamps progress
' in external_sync_config, and rs2 is reused for every short lookup, so each lookup closes it
' before the next opens.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.Text.RegularExpressions
Imports ZalsaLio.Integration.ExternalSync
Imports Serilog
Partial Module MelroroBriljant
    ''' <summary>
    ''' Turns any field value into text by concatenating it onto an empty string, then keeps at most
    ''' maxLength leading characters to fit the target column. Shorter text is returned unchanged,
    ''' so an 8-character account number with maxLength 6 keeps its first 6 characters.
    ''' </summary>
    Private Function BriljantText(value As Object, maxLength As Integer) As String
        Return Left("" & value, maxLength)
    End Function

    ''' <summary>
    ''' Binds the same ten parameters for both the update and the insert of a supplier, so the two
    ''' statements write identical, length-limited values. Most values come from the current reader
    ''' row, while rkorg and termsOfPayment come from the caller, and termsOfPayment is bound
    ''' without being cut again.
    ''' </summary>
    Private Sub AddBriljantSupplierParameters(cmd As SqlCommand, lr As OleDbDataReader, rkorg As String, termsOfPayment As String)
        cmd.Parameters.AddWithValue("@number", BriljantText(lr("lnr"), 16))
        cmd.Parameters.AddWithValue("@orgno", BriljantText(rkorg, 14))
        cmd.Parameters.AddWithValue("@bgiro", BriljantText(lr("bg"), 34))
        cmd.Parameters.AddWithValue("@pgiro", BriljantText(lr("pg"), 13))
        cmd.Parameters.AddWithValue("@telephone", BriljantText(lr("tel"), 20))
        cmd.Parameters.AddWithValue("@telephone2", BriljantText(lr("fax"), 20))
        cmd.Parameters.AddWithValue("@name", BriljantText(lr("namn"), 50))
        cmd.Parameters.AddWithValue("@terms", termsOfPayment)
        cmd.Parameters.AddWithValue("@preacct", BriljantText(lr("kto"), 6))
        cmd.Parameters.AddWithValue("@customerno", BriljantText(lr("ref"), 20))
    End Sub

    ''' <summary>
    ''' Mirrors the Briljant rle table into imported_supplier for the configured company. On failure
    ''' the error is logged and the reader and Briljant connection are closed, but the exception is
    ''' not rethrown, so the caller carries on.
    ''' </summary>
    Private Sub ImportBriljantSuppliers()
        Dim lr As OleDbDataReader = Nothing
        Try
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
            OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)

            ' Resync removes this company's imported suppliers, except rows flagged int_nodelete.
            ' The loop below then updates those and inserts every other Briljant row.
            If int_status = 2 Then
                Serilog.Log.Information("Resync")
                Dim cmdDeleteExternalObjectMapping As New SqlCommand("delete from imported_supplier where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
                cmdDeleteExternalObjectMapping.ExecuteNonQuery()
            End If
            Dim cnt As Integer = 0
            Dim lcommand As New OleDbCommand("select * from rle", connBriljant)
            lr = lcommand.ExecuteReader()
            Dim listColumnNames As List(Of String) = (From Row In Enumerable.Range(0, lr.FieldCount).ToArray() Select lr.GetName(Row)).ToList()
            Dim importedSupplierCount As Integer = 0
            While lr.Read()
                Dim updatedRows As Integer = 0
                Dim rkorg As String = ""
                ' Terms of payment come from the bv column, limited to 50 characters before being
                ' bound as @terms.
                Dim terms_of_payment As String = BriljantText(lr("bv"), 50)
                Dim sql2 As String = ""
                ' The update also runs during a resync, where only rows kept by int_nodelete can
                ' match.
                    sql2 = "update imported_supplier set str_organisation_number = @orgno, str_bgiro = @bgiro, str_pgiro = @pgiro, str_telephone = @telephone, str_telephone2 = @telephone2, str_name = @name, str_code_of_terms_of_payment = @terms, str_preacct = @preacct, str_our_customer_number = @customerno where str_number = @number and int_company = " & __global__externalSyncConfig.Company
                    ' Matching is on str_number plus company, and the returned row count decides
                    ' whether an insert follows.
                    Dim cmdExternalObjectMapping2 As New SqlCommand(sql2, conn2)
                    AddBriljantSupplierParameters(cmdExternalObjectMapping2, lr, rkorg, terms_of_payment)
                    updatedRows = cmdExternalObjectMapping2.ExecuteNonQuery()
                ' No match means a new supplier, or one the resync delete removed, so the same
                ' values are inserted with the company number appended.
                If updatedRows = 0 Then
                    sql2 = "insert into imported_supplier (str_number, str_organisation_number, str_bgiro, str_pgiro, str_telephone, str_telephone2, str_name, str_code_of_terms_of_payment, str_preacct, str_our_customer_number, int_company) values (@number, @orgno, @bgiro, @pgiro, @telephone, @telephone2, @name, @terms, @preacct, @customerno, " & __global__externalSyncConfig.Company & ")"
                    cmdExternalObjectMapping2 = New SqlCommand(sql2, conn2)
                    AddBriljantSupplierParameters(cmdExternalObjectMapping2, lr, rkorg, terms_of_payment)
                    updatedRows = cmdExternalObjectMapping2.ExecuteNonQuery()
                End If
                ' More than one updated row means str_number is not unique within the company.
                ' This is only logged, and processing continues.
                If updatedRows > 1 Then
                    Serilog.Log.Information("WARNING! externalSyncImportBriljantSuppliers: updatedRows = " & updatedRows & " on " & sql2)
                End If
                importedSupplierCount += 1
                If importedSupplierCount Mod 100 = 0 Then
                End If
                cnt = cnt + 1
                ' time_sync is rewritten on conn3 after every row, so it reflects the last
                ' processed row rather than the end of the run.
                Dim cmdExternalSyncConfig3 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
                cmdExternalSyncConfig3.ExecuteNonQuery()
            End While
            lr.Close()
            CloseBriljantConnection(connBriljant)
        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantSuppliers: " & ex.Message)
            If lr IsNot Nothing AndAlso Not lr.IsClosed Then lr.Close()
            If connBriljant IsNot Nothing AndAlso connBriljant.State <> ConnectionState.Closed Then CloseBriljantConnection(connBriljant)
        End Try
    End Sub

    ''' <summary>
    ''' On a resync, removes this company's imported contacts except those flagged int_nodelete. In
    ''' any other status it does nothing, and no Briljant data is read here.
    ''' </summary>
    Private Sub ImportBriljantContacts()
        If int_status = 2 Then
            Dim cmdDeleteExternalObjectMapping As New SqlCommand("delete from imported_contact where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
            cmdDeleteExternalObjectMapping.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Imports Briljant articles from the far table into article, creating missing units and
    ''' linking each local article to its Briljant number through article_imported_link. Errors are
    ''' logged and the shared readers and connection are closed without rethrowing.
    ''' </summary>
    Private Sub ImportBriljantMelroroArticle()
        Dim lr As OleDbDataReader = Nothing
        Try
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
            OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)
            Dim lcommand As New OleDbCommand("select * from far", connBriljant)
            lr = lcommand.ExecuteReader()
            Dim listColumnNames As List(Of String) = (From Row In Enumerable.Range(0, lr.FieldCount).ToArray() Select lr.GetName(Row)).ToList()
            Dim articleFrittKod3 As String = __global__externalSyncConfig.Parameter2
            Dim articleFrittField3 As String = "fritt3"
            Dim importedArticleCount As Integer = 0
            Dim carticle As Integer = 0
            While lr.Read()
                ' Regex.IsMatch uses Parameter2 as the pattern and fritt3 as the input, so a match
                ' anywhere in fritt3 is enough unless the pattern is anchored.
                If Regex.IsMatch("" & lr(articleFrittField3), articleFrittKod3) Then
                    Dim sync_key As String = lr("anr")
                    ' Leading zeros are stripped, so anr 000457 becomes 457. That form serves both
                    ' as the local str_no and as the stored imported number.
                    sync_key = sync_key.TrimStart("0")
                    Dim articleno As String = sync_key
                    ' A row whose number equals the stored SyncKey is skipped, except during a
                    ' resync.
                    If isnull(__global__externalSyncConfig.SyncKey, "") <> articleno Or int_status = 2 Then
                        Dim unit As Integer = 0
                        Dim unitOriginal = lr("enh")
                        ' Units are looked up by name under the article_unit property. Because
                        ' LIKE is used, any % or _ in the Briljant unit text acts as a wildcard.
                        Dim cmdUnit As New SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @unit", conn2)
                        cmdUnit.Parameters.AddWithValue("@unit", "" & unitOriginal)
                        rs2 = cmdUnit.ExecuteReader
                        If rs2.Read Then
                            unit = rs2("int_no")
                            rs2.Close()
                        Else
                            rs2.Close()
                            ' A missing unit is created with int_no one above the highest existing
                            ' unit number, for example 8 when the top is 7, or 1 when none exist.
                            ' It is then read back with the same lookup to get that number.
                            query = New SqlCommand("insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon) values ((select id from object_property where str_name = 'article_unit'), (select isnull(max(int_no), 0) + 1 from object_value where int_property = (select id from object_property where str_name = 'article_unit')), @unit, " & "'', " & "0, " & "'0,1', " & "'', " & "getdate(), " & "''" & ")", conn2)
                            query.Parameters.AddWithValue("@unit", "" & unitOriginal)
                            query.ExecuteNonQuery()
                            query = New SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @unit", conn2)
                            query.Parameters.AddWithValue("@unit", "" & unitOriginal)
                            rs2 = query.ExecuteReader
                            If rs2.Read Then
                                unit = rs2("int_no")
                            End If
                            rs2.Close()
                        End If
                        Dim carticle2 As Integer = 0
                        Dim updatedrows As Integer = 0
                        Dim sql As Object = "update article set " & "str_name = @name, " & "int_unit = " & toSQLint(unit) & " " & "where str_no = @no"
                        Dim cmdUpdateArticle As New SqlCommand(sql, conn2)
                        cmdUpdateArticle.Parameters.AddWithValue("@name", BriljantText(lr("namn"), 50))
                        ' Right keeps the last 16 characters, so longer article numbers lose their
                        ' leading characters. The id lookup and the insert below use the same cut.
                        cmdUpdateArticle.Parameters.AddWithValue("@no", Right(articleno, 16))
                        updatedrows = cmdUpdateArticle.ExecuteNonQuery()
                        ' An update hit means the article exists, so only its id is fetched for
                        ' the link step. If several rows share the number, the first id returned
                        ' is used.
                        If updatedrows > 0 Then
                            Dim cmdSelectArticle As New SqlCommand("select top 1 id from article with(nolock) where str_no = @no", conn2)
                            cmdSelectArticle.Parameters.AddWithValue("@no", Right(articleno, 16))
                            rs2 = cmdSelectArticle.ExecuteReader
                            If rs2.Read Then
                                carticle2 = rs2("id")
                            End If
                            rs2.Close()
                        Else

                            Dim article_category As String = "group"
                            Dim articleCategoryNo As Integer = 0
                            Dim article_category_array_element As String = article_category
                            ' Picks the first article_category whose str_parameter lists group
                            ' after briljant=.
                            rs2 = New SqlCommand("select int_no, str_parameter from object_value where int_property = (select id from object_property where str_name = 'article_category') and str_parameter like '%briljant=%'", conn2).ExecuteReader
                            Do While rs2.Read
                                Dim val_array() As String
                                Dim val As String = rs2("str_parameter")
                                ' Takes the text after briljant= up to the next &, then splits it
                                ' on commas. For example, briljant=group,misc&x=1 yields group and
                                ' misc, which matches.
                                val_array = Split(Split(Split(val, "briljant=")(1), "&")(0), ",")
                                If val_array.Contains(article_category_array_element) Then
                                    articleCategoryNo = rs2("int_no")
                                    Exit Do
                                End If
                            Loop
                            rs2.Close()

                            ' Without a tagged category, default_article_category from
                            ' meta_setting is used, converted to Integer. It stays 0 if the
                            ' setting is absent, and the article type below follows the same rule.
                            If articleCategoryNo = 0 Then
                                rs2 = New SqlCommand("select str_value from meta_setting where str_property = 'default_article_category'", conn2).ExecuteReader
                                If rs2.Read Then articleCategoryNo = rs2("str_value")
                                rs2.Close()
                            End If

                            Dim articleTypeNo As Integer = 0
                            rs2 = New SqlCommand("select str_value from meta_setting where str_property = 'default_article_type'", conn2).ExecuteReader
                            If rs2.Read Then articleTypeNo = rs2("str_value")
                            rs2.Close()

                            ' New articles get zero prices, product type 2 and the default article
                            ' type. Unit, category and type are inlined through toSQLint.
                            sql = "insert into article (str_no, str_name, int_unit, dec_pricebuy, dec_price, int_no, int_category, int_producttype, time_created, int_deleted, int_type, int_flags) values (@no, " & "@name, " & toSQLint(unit) & ", " & "0, " & "0, " & "0, " & toSQLint(articleCategoryNo) & ", " & 2 & ", " & "getdate(), " & "0, " & toSQLint(articleTypeNo) & ", " & "0" & ")"
                            ' Appending select scope_identity() returns the new id in the same
                            ' batch, read below as the first column.
                            query = New SqlCommand(sql & "; select scope_identity()", conn2)
                            ' The number is cut like in the update; the name is passed here at full length.
                            query.Parameters.AddWithValue("@no", Right(articleno, 16))
                            query.Parameters.AddWithValue("@name", "" & lr("namn"))
                            rs2 = query.ExecuteReader

                            If rs2.Read Then
                                carticle2 = rs2(0)
                            End If
                            rs2.Close()
                        End If
                        If updatedrows > 1 Then
                            Log.Information("WARNING! externalSyncImportBriljantMelroroArticle: updatedRows = " & updatedrows & " on " & sql)
                        End If
                        importedArticleCount += 1
                        If importedArticleCount Mod 100 = 0 Then
                        End If
                        ' Linking needs a local id. If neither the select nor scope_identity
                        ' yielded one, the row is counted but not linked.
                        If carticle2 > 0 Then
                            Dim sync_imported_articleno_val = articleno
                            Dim syncExisting As String = ""
                            Dim article_imported_link_id As Integer
                            ' Only a link for this company and article with a non-null imported
                            ' number is considered. An article whose links all have null numbers
                            ' therefore gets a new link row.
                            rs2 = New SqlCommand("select top 1 id, str_imported_articleno from article_imported_link with(nolock) where int_company = " & __global__externalSyncConfig.Company & " and str_imported_articleno IS NOT NULL and int_article = " & toSQLint(carticle2), conn2).ExecuteReader
                            Dim containsRows As Boolean = rs2.Read()
                            syncExisting = If(containsRows, rs2("str_imported_articleno"), String.Empty)
                            article_imported_link_id = If(containsRows, rs2("id"), 0)
                            rs2.Close()
                            If Not containsRows Then
                                Dim cmdInsertArticleImportedLink As New SqlCommand("insert into article_imported_link (int_company, str_imported_articleno, int_article) values (" & "" & __global__externalSyncConfig.Company & ", " & "@articleno, " & toSQLint(carticle2) & ")", conn2)
                                cmdInsertArticleImportedLink.Parameters.AddWithValue("@articleno", sync_imported_articleno_val)
                                cmdInsertArticleImportedLink.ExecuteNonQuery()
                            Else
                                ' An existing link is rewritten only when its stored number
                                ' differs from the current one.
                                If sync_imported_articleno_val <> syncExisting Then
                                    Dim query = New SqlCommand($"update article_imported_link SET str_imported_articleno = @articleno WHERE id = {toSQLint(article_imported_link_id)}", conn2)
                                    query.Parameters.AddWithValue("@articleno", sync_imported_articleno_val)
                                    query.ExecuteNonQuery()
                                End If
                            End If
                        End If
                    End If
                    ' carticle and time_sync advance for every row that passed the fritt3 filter,
                    ' including rows skipped by the SyncKey check.
                    carticle = carticle + 1
                    Dim cmdExternalSyncConfig3 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
                    cmdExternalSyncConfig3.ExecuteNonQuery()
                End If
            End While
            lr.Close()
            CloseBriljantConnection(connBriljant)
        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantMelroroArticle: " & ex.Message)
            ' rs2 is a shared module reader, so it is closed here together with lr and the
            ' Briljant connection.
            If rs2 IsNot Nothing AndAlso Not rs2.IsClosed Then rs2.Close()
            If lr IsNot Nothing AndAlso Not lr.IsClosed Then lr.Close()
            If connBriljant IsNot Nothing AndAlso connBriljant.State <> ConnectionState.Closed Then CloseBriljantConnection(connBriljant)
        End Try
    End Sub

    ''' <summary>
    ''' Processes this company's queued external_sync entries one at a time through
    ''' ProcessEntryBriljant, with the retry schedule built into the selection query.
    ''' </summary>
    Private Sub ExportBriljant()
        If externalSyncToProcessExists(__global__externalSyncConfig.Company) Then
            Dim listObjecttype As New List(Of String)
            ' The integers are stored as strings, and Join turns them into 0,1,2,3,4 for the in
            ' clause.
            listObjecttype.Add(0)
            listObjecttype.Add(1)
            listObjecttype.Add(2)
            listObjecttype.Add(3)
            listObjecttype.Add(4)

            ' Retry backoff works as follows. A new entry runs at once; after one attempt it waits
            ' more than 600 s, after two more than 7200 s, and after three more than 72000 s. From
            ' four attempts on it is never selected. Entries with int_noretry set are picked only
            ' on their first attempt, and the rest are handled in id order.
            Dim sql As String = "select * from external_sync with (nolock) where time_completed is null and int_company = " & __global__externalSyncConfig.Company & " and int_objecttype in (" & Join(listObjecttype.ToArray, ",") & ") and ( (isnull(int_attempts, 0) = 0) or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) ) and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) order by int_company, id"
            query = New SqlCommand(sql, conn2)
            rs2 = query.ExecuteReader
            Try
            Do While rs2.Read()
                ' id and int_attempts are module-level fields, set for the current entry before
                ' ProcessEntryBriljant runs, since that method takes no arguments.
                id = rs2("id")
                int_attempts = rs2("int_attempts")
                Try
                    If sync_debug Then Log.Information("Starting watchdog timer")
                    ' syncStatus is cleared before each entry so a previous entry's result cannot
                    ' carry over.
                    syncStatus = False
                    Dim st As Stopwatch = Stopwatch.StartNew()
                    Dim sqlIncrementSyncAttempts As String = IncrementSyncAttemptsSql(id)
                    ' The attempt counter is raised on conn3 while rs2 is still open on conn2.
                    ' Because this happens before processing, an entry that throws still counts
                    ' toward the retry schedule.
                    query = New SqlCommand(sqlIncrementSyncAttempts, conn3)
                    query.ExecuteNonQuery()
                    ProcessEntryBriljant()
                    ' str_synckey records the id of the last entry whose processing returned
                    ' without an exception.
                    query = New SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = " & id & " where id = " & __global__externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()
                Catch ex As Exception
                    ' Errors from one entry are logged and the loop moves on to the next entry.
                    Log.Error(ex, ex.ToString)
                End Try
            Loop
            Finally
            ' Closes the shared rs2 even when the loop throws, since other routines reuse it.
            rs2.Close()
            End Try
        End If
    End Sub
End Module

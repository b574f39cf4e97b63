' Imports articles from Fortnox into the local article table, using the Fortnox API library's
' ArticleConnector and the shared SQL connection conn2. The one routine pages through the Fortnox
' article list and fetches each article again by number. It can filter articles with a regex
' against their note. It then finds or creates unit and supplier lookup values in object_value,
' and updates the matching article row or inserts a new one when the Fortnox article is active. It
' then keeps article_imported_link in step for the configured company, and all queries share the
' module-level reader rs2, so each reader is closed before the next command runs on conn2.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities


Partial Module MelroroFortnox3


    ' *** ARTICLE IMPORT *** 
    Private Sub InvokeFortnox3RekylArticleImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)
        Dim cmdSQL As SqlCommand
        Dim connector As ArticleConnector
        Dim Articles As Entities.Articles
        ' numberOfItems is set once before paging and never reset, so it counts new unit and
        ' supplier lookup entries across all pages; page and limit drive the Fortnox paging.
        Dim numberOfItems, page, limit As Integer

        ' Credentials are set before any connector is created, and the rest of the routine reads
        ' its settings from RekylCommon.externalSyncConfig, not from the parameter.
        SetConnectionCredentials(externalSyncConfig)
        Dim status As Integer? = RekylCommon.externalSyncConfig.Status
        ' A status of 2 marks a manual run, which disables the modified-since filter below and
        ' also bypasses the SyncKey check further down.
        Dim manualSync As Boolean = status = 2

        Dim lastSyncTime As DateTime = initSync(manualSync, "article")

        ' Parameter4 controls whether the Fortnox Active flag is mapped onto int_deleted; only the
        ' exact string "1" turns this on.
        Dim setting As String = RekylCommon.externalSyncConfig.Parameter4

        connector = New ArticleConnector
        If Not manualSync Then
            ' Scheduled runs ask Fortnox only for articles modified since the last sync, after
            ' ModiefiedTolerance adjusts that time; manual runs leave LastModified unset and fetch
            ' every article.
            connector.LastModified = CDate(ModiefiedTolerance(lastSyncTime))
        End If
        connector.RequestXml = True
        connector.ResponseXml = True

        numberOfItems = 0
        ' Pages are 1-based with 500 articles each; for example, 1200 articles give three pages,
        ' and the loop runs for pages 1, 2 and 3.
        page = 1 : limit = 500

        Dim restrictionRegexParse As String

        ' The condition is tested at the bottom, so the first page is always requested even when
        ' Fortnox reports no pages.
        Do
            connector.Page = page
            connector.Limit = limit
            ' Sort settings are reapplied on every page so that consecutive pages continue the
            ' same ascending order by article number.
            connector.SortBy = Sort.By.Article.ArticleNumber
            connector.SortOrder = Sort.Order.Ascending

            Try
                ' Only IOException is caught here; it ends the whole import without recording a
                ' sync time, so the next run starts again from the previous sync time.
                Articles = connector.Find
            Catch ex As IO.IOException
                Serilog.Log.Error(ex, ex.Message)
                Exit Sub
            End Try

            Dim TotalItems = Articles.TotalResources

            ' A connector error on the list request is logged, but processing continues with
            ' whatever the returned Articles holds.
            If connector.HasError Then
                Serilog.Log.Error("ERROR externalSyncImportFortnox3RekylArticle: " + connector.Error.Message)
            End If

            ' Parameter3 is reread for each page, and Nothing becomes an empty string, which
            ' disables the note filter.
            restrictionRegexParse = RekylCommon.externalSyncConfig.Parameter3

            If restrictionRegexParse Is Nothing Then
                restrictionRegexParse = ""
            End If

            ' These counters are reset at the start of each page, so they only describe the
            ' current page.
            Dim createdRekylArticle = 0
            Dim addedSuppliers = 0
            Dim updatedRekylArticles = ""

            For Each article In Articles.ArticleSubset
                ' Each listed article is fetched again by number, and the fetched fortnoxArticle,
                ' not the list entry, supplies every value written below.
                Dim fortnoxArticle As Article = connector.Get(article.ArticleNumber)
                If connector.HasError Then
                    Serilog.Log.Information($"Fortnox Error on rekyl article import: {connector.Error.Message}")
                Else

                    ' Counts articles whose individual fetch reported no connector error.
                    createdRekylArticle += 1

                    If connector.HasError Then
                        Serilog.Log.Error("ERROR externalSyncImportFortnox3RekylArticle: " + connector.Error.Message)
                        Serilog.Log.Information("article item: " + article.ArticleNumber + ", " + article.Description + ", " + article.DisposableQuantity + ", " + article.EAN + ", " + article.Housework + ", " + article.PurchasePrice + ", " + article.QuantityInStock + ", " + article.ReservedQuantity + ", " + article.StockPlace + ", " + article.StockValue + ", " + article.Unit + ", " + article.WebshopArticle + ", " + article.url)
                    Else
                        ' The list gets a leading comma for every entry, for example ",A1,A2"; the
                        ' number is added before the note filter runs, so filtered articles are
                        ' listed too.
                        updatedRekylArticles = updatedRekylArticles + "," + fortnoxArticle.ArticleNumber

                        ' Only update article if note contains restriction
                        If restrictionRegexParse <> "" AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(If(fortnoxArticle.Note, "").ToUpper, restrictionRegexParse.ToUpper) Then
                            ' Both the note and the pattern are upper-cased before matching, so
                            ' the pattern matches without regard to case; a missing note is tested
                            ' as an empty string.
                            Continue For
                        End If

                        ' The article whose number equals the configured SyncKey is skipped on
                        ' scheduled runs and processed only on manual runs.
                        If isnull(RekylCommon.externalSyncConfig.SyncKey, "") <> fortnoxArticle.ArticleNumber Or status = 2 Then

                            Dim description As String = fortnoxArticle.Description

                            ' Get unit
                            Dim articleUnit As Integer = 0
                            Dim unit As String = fortnoxArticle.Unit
                            ' The unit name is compared with LIKE, so any % or _ characters in a
                            ' Fortnox unit act as wildcards; a missing unit is looked up as an
                            ' empty string.
                            Dim unitCommand As New SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @name", conn2)
                            unitCommand.Parameters.AddWithValue("@name", If(unit, ""))
                            ' The reader must be closed in both branches before another command
                            ' runs on conn2, because a connection serves one open reader at a time
                            ' unless multiple active result sets are enabled.
                            rs2 = unitCommand.ExecuteReader
                            Try
                                If rs2.Read Then
                                    articleUnit = rs2("int_no")
                                    rs2.Close()
                                Else
                                    rs2.Close()
                                    ' insert into index value
                                    cmdSQL = New SqlCommand("insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon) values ((select id from object_property where str_name = 'article_unit'), (select isnull(max(int_no), 0) + 1 from object_value where int_property = (select id from object_property where str_name = 'article_unit')), @name, '', 0, '0,1', '', getdate(), '')", conn2)
                                    cmdSQL.Parameters.AddWithValue("@name", If(unit, ""))
                                    cmdSQL.ExecuteNonQuery()
                                    ' This counter is shared with the supplier branch, so it
                                    ' counts new units as well as new suppliers.
                                    addedSuppliers += 1

                                    ' get rekyl object_property id
                                    cmdSQL = New SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @name", conn2)
                                    cmdSQL.Parameters.AddWithValue("@name", If(unit, ""))
                                    Serilog.Log.Information(cmdSQL.CommandText)
                                    rs2 = cmdSQL.ExecuteReader
                                    If rs2.Read Then
                                        articleUnit = rs2("int_no")
                                    End If
                                    rs2.Close()

                                    numberOfItems += 1
                                End If
                            Catch ex As Exception
                                ' Unlike the article update below, a unit lookup failure is
                                ' rethrown, which aborts the whole import before the sync time is
                                ' recorded.
                                Serilog.Log.Error(ex, "ERROR externalSyncImportFortnox3RekylArticle: " + ex.Message + ", " + cmdSQL.CommandText)
                                Throw ex
                            End Try

                            Dim manufacturer As String = fortnoxArticle.Manufacturer

                            ' Get manufacturer
                            Dim supplier As Integer = 0
                            ' With no manufacturer, supplier stays 0 and no supplier lookup value
                            ' is read or created.
                            If Not String.IsNullOrEmpty(manufacturer) Then
                                ' Suppliers are matched with equality rather than LIKE, so the
                                ' name must match exactly as the database collation compares it.
                                Dim supplierCommand As New SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_supplier') and str_name = @name", conn2)
                                supplierCommand.Parameters.AddWithValue("@name", manufacturer)
                                rs2 = supplierCommand.ExecuteReader
                                Try
                                    If rs2.Read Then
                                        supplier = rs2("int_no")
                                        rs2.Close()
                                    Else
                                        rs2.Close()
                                        ' insert into
                                        cmdSQL = New SqlCommand("insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon) values ((select id from object_property where str_name = 'article_supplier'), (select isnull(max(int_no), 0) + 1 from object_value where int_property = (select id from object_property where str_name = 'article_supplier')), @name, '', 0, '0,1', '', getdate(), '')", conn2)
                                        cmdSQL.Parameters.AddWithValue("@name", manufacturer)
                                        cmdSQL.ExecuteNonQuery()
                                        addedSuppliers += 1

                                        ' get rekyl object_property id
                                        cmdSQL = New SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_supplier') and str_name = @name", conn2)
                                        cmdSQL.Parameters.AddWithValue("@name", manufacturer)
                                        Serilog.Log.Information(cmdSQL.CommandText)
                                        rs2 = cmdSQL.ExecuteReader
                                        If rs2.Read Then
                                            supplier = rs2("int_no")
                                        End If
                                        rs2.Close()
                                        numberOfItems += 1
                                    End If
                                Catch ex As Exception
                                    Serilog.Log.Error(ex, "ERROR externalSyncImportFortnox3RekylArticle: " + ex.Message + ", " + cmdSQL.CommandText)
                                    Throw ex
                                End Try
                            End If

                            Dim houseWorkType? As Integer = Nothing
                            ' Get Housework Code for Fortnox
                            If Not String.IsNullOrEmpty(fortnoxArticle.HouseWorkType) Then
                                Dim fortnoxHouseworkType As String = fortnoxArticle.HouseWorkType
                                ' houseWorkType stays Nothing when Fortnox sends no housework
                                ' type, and that value is passed to toSQLint in both the update
                                ' and the insert.
                                houseWorkType = ConvertHousworkType(fortnoxHouseworkType)
                            End If

                            ' Only the exact lowercase string "true" counts as housework; any
                            ' other value, including Nothing, gives 0.
                            Dim housework = If(fortnoxArticle.Housework = "true", 1, 0)
                            Dim article_deleted = 0

                            ' Without this setting article_deleted stays 0, so every update clears
                            ' int_deleted even for articles that are inactive in Fortnox.
                            If setting = "1" Then
                                ' active
                                article_deleted = IIf(fortnoxArticle.Active = "true", 0, 1)
                            End If

                            Try
                                Dim article_id = 0
                                ' Numeric values are written into the SQL text through toSQLint
                                ' and toSQLdec, while text values go in as parameters; rows are
                                ' matched on str_no equal to the Fortnox article number.
                                Dim updateArticleCommand As New SqlCommand("update article set str_name = @name, " & "int_unit = " & toSQLint(articleUnit) & ", " & "int_supplier = " & toSQLint(supplier) & ", " & "str_badge = @badge, " & "dec_vatpercent = " & toSQLdec(fortnoxArticle.VAT) & "," & "str_salesaccount = @salesaccount," &
                                    "str_constructionaccount = @constructionaccount," &
                                    "str_euaccount = @euaccount," &
                                    "str_euvataccount = @euvataccount," &
                                    "str_exportaccount = @exportaccount," &
                                    "str_purchaseaccount = @purchaseaccount," &
                                    "int_housework = " & toSQLint(housework) & "," &
                                    "int_houseworktype = " & toSQLint(houseWorkType) & "," &
                                    "dec_pricebuy = " & toSQLdec(fortnoxArticle.PurchasePrice) & "," &
                                    "int_deleted = " & toSQLint(article_deleted) & "," &
                                    "time_modified = " & "getdate()" & "," &
                                    "dec_erp_stock_quantity = " & toSQLdec(fortnoxArticle.QuantityInStock) & " " &
                                    "where str_no = @no", conn2)
                                ' Text values are cut with Left to the column lengths used here:
                                ' 255 for name and number, 6 for each account, and
                                ' FortnoxProjectLeaderMaxLength for the EAN stored in str_badge.
                                updateArticleCommand.Parameters.AddWithValue("@name", Left(description, 255))
                                updateArticleCommand.Parameters.AddWithValue("@badge", Left(fortnoxArticle.EAN, FortnoxProjectLeaderMaxLength))
                                updateArticleCommand.Parameters.AddWithValue("@salesaccount", Left(fortnoxArticle.SalesAccount, 6))
                                updateArticleCommand.Parameters.AddWithValue("@constructionaccount", Left(fortnoxArticle.ConstructionAccount, 6))
                                updateArticleCommand.Parameters.AddWithValue("@euaccount", Left(fortnoxArticle.EUAccount, 6))
                                updateArticleCommand.Parameters.AddWithValue("@euvataccount", Left(fortnoxArticle.EUVATAccount, 6))
                                updateArticleCommand.Parameters.AddWithValue("@exportaccount", Left(fortnoxArticle.ExportAccount, 6))
                                updateArticleCommand.Parameters.AddWithValue("@purchaseaccount", Left(fortnoxArticle.PurchaseAccount, 6))
                                updateArticleCommand.Parameters.AddWithValue("@no", Left(fortnoxArticle.ArticleNumber, 255))
                                ' A positive row count means the article already existed, so its
                                ' id is read back by number for the link handling below.
                                If updateArticleCommand.ExecuteNonQuery > 0 Then

                                    Dim selectArticleCommand As New SqlCommand("select top 1 id from article with(nolock) where str_no = @no", conn2)
                                    selectArticleCommand.Parameters.AddWithValue("@no", Left(fortnoxArticle.ArticleNumber, 255))
                                    rs2 = selectArticleCommand.ExecuteReader
                                    If rs2.Read Then
                                        article_id = rs2("id")
                                    End If
                                    rs2.Close()

                                Else
                                    ' Means we did not update the article, and then we check if row is Active, if so add article.

                                    If fortnoxArticle.Active = "true" Then

                                        Dim formName As String = "group"
                                        Dim articleCategory As Integer = 0
                                        ' Category values carry a list in str_parameter, for
                                        ' example "x=1&fortnox=tools,group&y=2" yields "tools" and
                                        ' "group"; the first row whose list contains "group"
                                        ' exactly supplies the category.
                                        rs2 = New SqlCommand("select int_no, str_parameter from object_value where int_property = (select id from object_property where str_name = 'article_category') and str_parameter like '%fortnox=%'", conn2).ExecuteReader
                                        While rs2.Read
                                            Dim subStr0 As String() = Split(rs2("str_parameter"), "fortnox=")
                                            Dim subStr1 As String() = Split(subStr0(1), "&")
                                            Dim matchString As String() = Split(subStr1(0), ",")
                                            If matchString.Contains(formName) Then
                                                articleCategory = rs2("int_no")
                                                Exit While
                                            End If
                                        End While
                                        rs2.Close()

                                        ' No category found, look for default category
                                        If articleCategory = 0 Then
                                            ' The default category setting is stored as text and
                                            ' converted to Integer on assignment; if the setting
                                            ' is missing, the category stays 0.
                                            rs2 = New SqlCommand("select str_value from meta_setting where str_property = 'default_article_category'", conn2).ExecuteReader
                                            If rs2.Read Then
                                                articleCategory = rs2("str_value")
                                            End If
                                            rs2.Close()
                                        End If

                                        ' get default article type
                                        Dim articleType = 0
                                        ' The article type comes only from the
                                        ' default_article_type setting and stays 0 when that
                                        ' setting is absent.
                                        rs2 = New SqlCommand("select str_value from meta_setting where str_property = 'default_article_type'", conn2).ExecuteReader
                                        If rs2.Read Then
                                            articleType = rs2("str_value")
                                        End If
                                        rs2.Close()


                                        ' Add new article
                                        Dim insertArticleCommand As New SqlCommand("insert into article (str_no, str_name, int_unit, int_supplier, dec_pricebuy, dec_price, int_no, int_category, int_producttype, time_created, int_deleted, int_type, int_flags, str_badge,dec_vatpercent,str_salesaccount,str_constructionaccount,str_euaccount,str_euvataccount,str_exportaccount,str_purchaseaccount,int_housework,int_houseworktype,dec_erp_stock_quantity) " &
                                            "values (" &
                                            "@no, " &
                                            "@name, " & toSQLint(articleUnit) & ", " &
                                            toSQLint(supplier) & ", " &
                                            toSQLdec(fortnoxArticle.PurchasePrice) & ", " &
                                            "0, " &
                                            "0, " &
                                            toSQLint(articleCategory) & ", " &
                                            2 & ", " &
                                            "getdate(), " &
                                            "0, " &
                                            toSQLint(articleType) & ", " &
                                            "0, " &
                                            "@badge," &
                                            toSQLdec(fortnoxArticle.VAT) & "," &
                                            "@salesaccount," &
                                            "@constructionaccount," &
                                            "@euaccount," &
                                            "@euvataccount," &
                                            "@exportaccount," &
                                            "@purchaseaccount," &
                                            toSQLint(housework) & "," &
                                            toSQLint(houseWorkType) & "," &
                                            toSQLdec(fortnoxArticle.QuantityInStock) &
                                            "" &
                                            "); select scope_identity()", conn2)
                                        insertArticleCommand.Parameters.AddWithValue("@no", Left(fortnoxArticle.ArticleNumber, 255))
                                        insertArticleCommand.Parameters.AddWithValue("@name", Left(description, 255))
                                        insertArticleCommand.Parameters.AddWithValue("@badge", Left(fortnoxArticle.EAN, FortnoxProjectLeaderMaxLength))
                                        insertArticleCommand.Parameters.AddWithValue("@salesaccount", Left(fortnoxArticle.SalesAccount, 6))
                                        insertArticleCommand.Parameters.AddWithValue("@constructionaccount", Left(fortnoxArticle.ConstructionAccount, 6))
                                        insertArticleCommand.Parameters.AddWithValue("@euaccount", Left(fortnoxArticle.EUAccount, 6))
                                        insertArticleCommand.Parameters.AddWithValue("@euvataccount", Left(fortnoxArticle.EUVATAccount, 6))
                                        insertArticleCommand.Parameters.AddWithValue("@exportaccount", Left(fortnoxArticle.ExportAccount, 6))
                                        insertArticleCommand.Parameters.AddWithValue("@purchaseaccount", Left(fortnoxArticle.PurchaseAccount, 6))
                                        ' The insert returns no rows itself, so the first row read
                                        ' is the one from scope_identity, which holds the new
                                        ' article id.
                                        rs2 = insertArticleCommand.ExecuteReader
                                        If rs2.Read Then
                                            article_id = rs2(0)
                                        End If
                                        rs2.Close()
                                    End If
                                End If

                                ' article_id stays 0 when the existing row could not be read back
                                ' or when an inactive article was not inserted, and then no link
                                ' is touched.
                                If article_id > 0 Then

                                    Dim updatedArticleId As String = Left(fortnoxArticle.ArticleNumber, 255)

                                    Dim externalArticleId As String
                                    Dim externalArticleLinkId As Integer
                                    ' At most one link row per company and article is considered,
                                    ' and only rows with a non-null imported article number.
                                    rs2 = New SqlCommand("select top 1 id, str_imported_articleno from article_imported_link with(nolock) where int_company = " & RekylCommon.externalSyncConfig.Company & " and str_imported_articleno IS NOT NULL and int_article = " & toSQLint(article_id), conn2).ExecuteReader
                                    Dim hasRowImported As Boolean = rs2.Read
                                    externalArticleId = If(hasRowImported, rs2("str_imported_articleno"), String.Empty)
                                    externalArticleLinkId = If(hasRowImported, rs2("id"), 0)
                                    rs2.Close()

                                    ' With no link, one is created; an existing link is deleted
                                    ' when Fortnox reports the article inactive, or rewritten when
                                    ' its stored number differs from the current one.
                                    If Not hasRowImported Then 'Add article link
                                        Dim insertLinkCommand As New SqlCommand("insert into article_imported_link (int_company, str_imported_articleno, int_article) " &
                                                   "values (" & RekylCommon.externalSyncConfig.Company & ", " & "@articleno, " & toSQLint(article_id) & ")", conn2)
                                        insertLinkCommand.Parameters.AddWithValue("@articleno", updatedArticleId)
                                        insertLinkCommand.ExecuteNonQuery()
                                    ElseIf fortnoxArticle.Active = "false" Then 'Delete article from link
                                        ' The delete happens even when Parameter4 is not "1", so
                                        ' an inactive article loses its link while its article row
                                        ' stays active.
                                        Call New SqlCommand($"delete from article_imported_link where id = {externalArticleLinkId}", conn2).ExecuteNonQuery()
                                    ElseIf externalArticleId <> updatedArticleId Then 'Update link
                                        Dim updateLinkCommand As New SqlCommand($"update article_imported_link SET str_imported_articleno = @articleno WHERE id = {toSQLint(externalArticleLinkId)}", conn2)
                                        updateLinkCommand.Parameters.AddWithValue("@articleno", updatedArticleId)
                                        updateLinkCommand.ExecuteNonQuery()
                                    End If
                                End If
                            Catch ex As Exception
                                ' Errors while writing the article or its link are logged and the
                                ' loop moves on to the next article, so one bad article does not
                                ' stop the import.
                                Serilog.Log.Error("ERROR externalSyncImportFortnox3RekylArticle: " + ex.Message)
                                ' The shared reader may still be open when the error occurs, and
                                ' it must be closed so that the next article's commands can run on
                                ' conn2.
                                If rs2 IsNot Nothing AndAlso Not rs2.IsClosed Then rs2.Close()
                            End Try

                        End If
                    End If
                End If

            Next

            ' Next
            page += 1

        Loop While page <= toSQLint(Articles.TotalPages)

        ' The sync time is recorded once, after every page has been processed, so an aborted
        ' run is fetched again from the previous sync time.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)


    End Sub

End Module

' Imports articles from Fortnox into the local article tables, one page of 500 at a time, sorted
' by article number. For each article in a page, the full record is fetched, filtered by an
' optional note pattern, and then its unit and supplier are mapped to lookup rows, which are
' created on demand. The article row is then updated by article number, or inserted if it is
' missing and active, and its per-company import link is kept in step. All SQL runs on the shared
' connection conn2 through the shared reader rs2, so each reader is closed before the next command
' starts. After an initial sync, only articles modified since the last sync time are requested.
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports System.Text
Imports System.IO
Imports System.Data.OleDb
Imports Serilog

Partial Module MelroroFortnox3

    Private Sub InvokeFortnox3MelroroArticleImport(ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        ' The status is read from the module-level config in MelroroCommon, not from the
        ' parameter, so it relies on that shared config having been set before this point.
        Dim configStatus As Integer? = MelroroCommon.externalSyncConfig.Status
        Dim isInitialSync As Boolean = configStatus = Core.Types.SyncStatus.Initial_Sync
        'do inital sync
        Dim temp As Date = initSync(isInitialSync, "article")
        Dim cmd2 As SqlClient.SqlCommand = Nothing

        Dim vRootCategory As String

        vRootCategory = MelroroCommon.externalSyncConfig.Parameter4
        Dim articleCount As Integer = 0

        Dim fortnoxConnector As ArticleConnector = New ArticleConnector()
        If Not isInitialSync Then
            ' Incremental runs ask Fortnox only for articles changed since the adjusted last sync
            ' time. An initial sync leaves LastModified unset and pulls every article.
            fortnoxConnector.LastModified = ModiefiedTolerance(temp)
        End If

        fortnoxConnector.RequestXml = True
        fortnoxConnector.ResponseXml = True

        'loop all fortnox articles
        Dim articleList As Articles
        ' The page is 1-based, and each Find call returns at most pageLimit article subsets.
        Dim currentPage As Integer = 1
        Dim pageLimit As Integer = 500

        Do

            fortnoxConnector.Page = currentPage
            fortnoxConnector.Limit = pageLimit
            ' Sorting by article number ascending gives consecutive page requests one fixed order
            ' to step through.
            fortnoxConnector.SortBy = Sort.By.Article.ArticleNumber
            fortnoxConnector.SortOrder = Sort.Order.Ascending
            Try
                ' An IOException from Find ends the whole import loop after logging. Other
                ' exception types are not caught here and reach the caller.
                articleList = fortnoxConnector.Find()
            Catch ex As IOException
                Log.Error(ex, ex.Message)
                Exit Do
            End Try

            Dim internal As Integer = articleList.TotalResources

            ' A Fortnox error on the list call is only logged. Processing continues with whatever
            ' articleList holds.
            If fortnoxConnector.HasError Then
                Log.Error("ERROR externalSyncImportFortnox3MelroroArticle: " & fortnoxConnector.Error.Message)
            End If

            ' SCRUM-4485: Always compare against string
            Dim vFortnoxNoteMatch As String = MelroroCommon.externalSyncConfig.Parameter3
            ' An empty pattern disables the note filter at the check further down.
            If IsDBNull(vFortnoxNoteMatch) Then
                vFortnoxNoteMatch = ""
            End If

            Dim importedArticleCount As Integer = 0
            Dim countAllArticles As Integer = 0
            Dim helperString As String = ""

            For Each item As ArticleSubset In articleList.ArticleSubset

                ' Each subset gets a second request for the full article, because fields such as
                ' Note, Manufacturer, the accounts and VAT are read from the full record.
                Dim fortnoxArticle As Article = fortnoxConnector.Get(item.ArticleNumber)

                If fortnoxConnector.HasError Then
                    ' An article that fails to load is logged and skipped, and the sync time is
                    ' not updated for it.
                    Log.Information($"Fortnox Error on melroro article import: {fortnoxConnector.Error.Message}")
                Else
                    importedArticleCount += 1

                    If fortnoxConnector.HasError Then

                        Log.Error("ERROR externalSyncImportFortnox3MelroroArticle: " & fortnoxConnector.Error.Message)
                        Log.Information("article item: " & item.ArticleNumber & ", " & item.Description & ", " & item.DisposableQuantity & ", " & item.EAN & ", " & item.Housework & ", " & item.PurchasePrice & ", " & item.QuantityInStock & ", " & item.ReservedQuantity & ", " & item.StockPlace & ", " & item.StockValue & ", " & item.Unit & ", " & item.WebshopArticle & ", " & item.url)
                    Else
                        helperString += "," & fortnoxArticle.ArticleNumber
                        ' The pattern is used as a regular expression, and both sides are
                        ' uppercased so the match ignores case. For example, the pattern "web"
                        ' matches the note "Webshop item" because "WEB" is found in "WEBSHOP
                        ' ITEM". Articles that do not match jump past the sync-time update.
                        If Not System.Text.RegularExpressions.Regex.IsMatch(fortnoxArticle.Note.ToUpper(), vFortnoxNoteMatch.ToUpper()) And vFortnoxNoteMatch <> "" Then
                            GoTo NextArticle
                        End If

                        ' Outside the initial sync, the article whose number equals the config
                        ' SyncKey is not written. Every other article is written on every run.
                        If isnull(MelroroCommon.externalSyncConfig.SyncKey, "") <> CType(fortnoxArticle.ArticleNumber, String) Or configStatus = Core.Types.SyncStatus.Initial_Sync Then


                            'check current property values
                            Dim helperString1 As String = fortnoxArticle.Description
                            Dim unitId As Integer = 0
                            Dim unit As String = fortnoxArticle.Unit

                            ' Units are rows of object_value under the 'article_unit' property,
                            ' and the unit is matched by name with LIKE. Any % or _ in a Fortnox
                            ' unit therefore acts as a wildcard, and a null unit is looked up as
                            ' an empty name.
                            Dim unitCommand As New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @name", conn2)
                            unitCommand.Parameters.AddWithValue("@name", If(unit, ""))
                            ' rs2 is the module-level reader shared by all queries here. It must
                            ' be closed before the next command runs on conn2, because a
                            ' connection without multiple active result sets allows only one open
                            ' reader.
                            rs2 = unitCommand.ExecuteReader
                            Try

                                'populate unit
                                If rs2.Read Then
                                    'article unit already exist
                                    unitId = rs2.Item("int_no")
                                    rs2.Close()

                                Else
                                    'add unit
                                    rs2.Close()
                                    ' A new unit takes the next free int_no within the property:
                                    ' the highest existing number plus one, or 1 when none exist.
                                    ' For example, with units numbered up to 7, the new unit gets
                                    ' 8.
                                    cmd2 = New SqlClient.SqlCommand("insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon) values ((select id from object_property where str_name = 'article_unit'), (select isnull(max(int_no), 0) + 1 from object_value where int_property = (select id from object_property where str_name = 'article_unit')), @name, '', 0, '0,1', '', getdate(), '')", conn2)
                                    cmd2.Parameters.AddWithValue("@name", If(unit, ""))
                                    cmd2.ExecuteNonQuery()
                                    countAllArticles += 1

                                    'determine id
                                    cmd2 = New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @name", conn2)
                                    cmd2.Parameters.AddWithValue("@name", If(unit, ""))
                                    Log.Information(cmd2.CommandText)

                                    rs2 = cmd2.ExecuteReader
                                    If rs2.Read Then
                                        unitId = rs2.Item("int_no")
                                    End If
                                    rs2.Close()


                                    articleCount += 1
                                End If

                            Catch ex As Exception
                                Log.Error(ex, "ERROR externalSyncImportFortnox3MelroroArticle: " & ex.Message & ", " & cmd2.CommandText)
                                ' Lookup failures are logged and rethrown, which stops the import
                                ' for all remaining articles, unlike article write failures, which
                                ' are only logged.
                                Throw ex
                            End Try

                            'determine supplier
                            Dim supplierNo As Integer = 0
                            ' Without a manufacturer, supplierNo stays 0 and no supplier lookup or
                            ' insert happens.
                            If Not String.IsNullOrEmpty(fortnoxArticle.Manufacturer) Then

                                Dim unit_temp As String = fortnoxArticle.Manufacturer

                                Dim supplierCommand As New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_supplier') and str_name like @name", conn2)
                                supplierCommand.Parameters.AddWithValue("@name", If(unit_temp, ""))
                                rs2 = supplierCommand.ExecuteReader
                                Try
                                    If rs2.Read Then
                                        'supplier already exist
                                        supplierNo = rs2.Item("int_no")
                                        rs2.Close()
                                    Else
                                        'add supplier
                                        rs2.Close()
                                        ' Suppliers follow the same numbering rule as units, but
                                        ' under the 'article_supplier' property, and the
                                        ' manufacturer name becomes the lookup value.
                                        cmd2 = New SqlClient.SqlCommand("insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon) values ((select id from object_property where str_name = 'article_supplier'), (select isnull(max(int_no), 0) + 1 from object_value where int_property = (select id from object_property where str_name = 'article_supplier')), @name, '', 0, '0,1', '', getdate(), '')", conn2)
                                        cmd2.Parameters.AddWithValue("@name", If(unit_temp, ""))
                                        cmd2.ExecuteNonQuery()
                                        countAllArticles += 1

                                        'determine id
                                        cmd2 = New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_supplier') and str_name like @name", conn2)
                                        cmd2.Parameters.AddWithValue("@name", If(unit_temp, ""))
                                        Log.Information(cmd2.CommandText)

                                        rs2 = cmd2.ExecuteReader
                                        If rs2.Read Then
                                            supplierNo = rs2.Item("int_no")
                                        End If
                                        rs2.Close()

                                        articleCount += 1

                                    End If

                                Catch ex As Exception
                                    Log.Error(ex, "ERROR externalSyncImportFortnox3MelroroArticle: " & ex.Message & ", " & cmd2.CommandText)
                                    Throw ex
                                End Try
                            End If


                            'determine houseworktype
                            Dim houseworkType As Integer? = Nothing

                            ' A missing housework type leaves houseworkType as Nothing, which is
                            ' then passed as is to toSQLint in the update and insert.
                            If Not String.IsNullOrEmpty(fortnoxArticle.HouseWorkType) Then
                                houseworkType = ConvertHousworkType(fortnoxArticle.HouseWorkType)
                            End If

                            ' Only the exact string "true" sets the housework flag to 1. Any other
                            ' value gives 0.
                            Dim houseworkValue As Integer = If(fortnoxArticle.Housework = "true", 1, 0)

                            'get deleted status if limited by root category
                            Dim deleted As Integer = 0
                            ' The deleted flag follows the Fortnox Active field only when
                            ' Parameter4 is "1". Otherwise updated articles are written with
                            ' int_deleted 0.
                            If vRootCategory = "1" Then
                                deleted = IIf(fortnoxArticle.Active = "true", 0, 1)
                            End If

                            Try

                                Dim storeId As Integer = 0


                                ' The update matches on str_no, the Fortnox article number cut to
                                ' 255 characters. Names are cut to 255 characters, account fields
                                ' to 6, and the EAN to FortnoxProjectLeaderMaxLength before they
                                ' are written. If no row is affected, the article is treated as
                                ' new.
                                If (New SqlClient.SqlCommand("update article set " &
                                                                      "str_name = '" & Left(MelroroCommon.toSQLstr(helperString1), 255) & "', " &
                                                                      "int_unit = " & MelroroCommon.toSQLint(unitId) & ", " &
                                                                      "int_supplier = " & MelroroCommon.toSQLint(supplierNo) & ", " &
                                                                      "str_badge = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.EAN), FortnoxProjectLeaderMaxLength) & "', " &
                                                                      "dec_vatpercent = " & MelroroCommon.toSQLdec(fortnoxArticle.VAT) & "," &
                                                                      "str_salesaccount = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.SalesAccount), 6) & "'," &
                                                                    "str_constructionaccount = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.ConstructionAccount), 6) & "'," &
                                                                    "str_euaccount = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.EUAccount), 6) & "'," &
                                                                    "str_euvataccount = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.EUVATAccount), 6) & "'," &
                                                                    "str_exportaccount = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.ExportAccount), 6) & "'," &
                                                                    "str_purchaseaccount = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.PurchaseAccount), 6) & "'," &
                                                                    "int_housework = " & MelroroCommon.toSQLint(houseworkValue) & "," &
                                                                    "int_houseworktype = " & MelroroCommon.toSQLint(houseworkType) & "," &
                                                                      "dec_pricebuy = " & MelroroCommon.toSQLdec(fortnoxArticle.PurchasePrice) & "," &
                                                                      "int_deleted = " & MelroroCommon.toSQLint(deleted) & "," &
                                                                      "time_modified = " & "getdate()" & "," &
                                                                      "dec_erp_stock_quantity = " & MelroroCommon.toSQLdec(fortnoxArticle.QuantityInStock) & " " &
                                                                      "where str_no = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.ArticleNumber), 255) & "'", conn2)).ExecuteNonQuery > 0 Then

                                    ' After an update, the local id is read back by article
                                    ' number, so the link step below can use it.
                                    rs2 = New SqlClient.SqlCommand("select top 1 id from article with(nolock) where str_no = '" & Left(MelroroCommon.toSQLstr(fortnoxArticle.ArticleNumber), 255) & "'", conn2).ExecuteReader
                                    If rs2.Read Then
                                        storeId = rs2.Item("id")
                                    End If
                                    rs2.Close()

                                ElseIf fortnoxArticle.Active = "true" Then
                                    ' Article doesn't exist and is active, create it

                                    Dim groupString As String = "group"
                                    Dim articleGroup As Integer = 0

                                    Dim check As String = groupString
                                    ' Only category rows whose str_parameter contains "fortnox="
                                    ' are read, so splitting on "fortnox=" always yields a second
                                    ' part.
                                    rs2 = New SqlClient.SqlCommand("select int_no, str_parameter from object_value where int_property = (select id from object_property where str_name = 'article_category') and str_parameter like '%fortnox=%'", conn2).ExecuteReader
                                    While rs2.Read
                                        ' The text after "fortnox=" is cut at the next "&" and
                                        ' split on commas. For example, "a=1&fortnox=group,x&b=2"
                                        ' yields {"group","x"}, which contains "group", so that
                                        ' row's int_no becomes the category. The first matching
                                        ' row wins.
                                        Dim fortnoxparamList = Split(Split(Split(rs2.Item("str_parameter"), "fortnox=")(1), "&")(0), ",")
                                        If fortnoxparamList.Contains(check) Then
                                            articleGroup = rs2.Item("int_no")
                                            Exit While
                                        End If
                                    End While
                                    rs2.Close()

                                    ' If no category was found, get standard-category
                                    If articleGroup = 0 Then
                                        rs2 = New SqlClient.SqlCommand("select str_value from meta_setting where str_property = 'default_article_category'", conn2).ExecuteReader
                                        If rs2.Read Then
                                            ' The setting is stored as text and converted to an
                                            ' integer on assignment. A non-numeric value throws,
                                            ' and the outer handler for this article catches it.
                                            articleGroup = rs2.Item("str_value")
                                        End If
                                        rs2.Close()
                                    End If

                                    Dim articleType As Integer = 0
                                    rs2 = New SqlClient.SqlCommand("select str_value from meta_setting where str_property = 'default_article_type'", conn2).ExecuteReader
                                    If rs2.Read Then
                                        articleType = rs2.Item("str_value")
                                    End If
                                    rs2.Close()

                                    'insert and find generated id
                                    rs2 = New SqlClient.SqlCommand("insert into article (str_no, str_name, int_unit, int_supplier, dec_pricebuy, dec_price, int_no, int_category, int_producttype, time_created, int_deleted, int_type, int_flags, str_badge,dec_vatpercent,str_salesaccount,str_constructionaccount,str_euaccount,str_euvataccount,str_exportaccount,str_purchaseaccount,int_housework,int_houseworktype,dec_erp_stock_quantity) values ('" & Left(MelroroCommon.toSQLstr(fortnoxArticle.ArticleNumber), 255) & "', '" & Left(MelroroCommon.toSQLstr(helperString1), 255) & "', " & MelroroCommon.toSQLint(unitId) & ", " & MelroroCommon.toSQLint(supplierNo) & ", " & MelroroCommon.toSQLdec(fortnoxArticle.PurchasePrice) & ", " & "0, " & "0, " & MelroroCommon.toSQLint(articleGroup) & ", " & 2 & ", " & "getdate(), " & "0, " & MelroroCommon.toSQLint(articleType) & ", " & "0, " & "'" & Left(MelroroCommon.toSQLstr(fortnoxArticle.EAN), FortnoxProjectLeaderMaxLength) & "'," & MelroroCommon.toSQLdec(fortnoxArticle.VAT) & "," & "'" & Left(MelroroCommon.toSQLstr(fortnoxArticle.SalesAccount), 6) & "'," & "'" & Left(MelroroCommon.toSQLstr(fortnoxArticle.ConstructionAccount), 6) & "'," & "'" & Left(MelroroCommon.toSQLstr(fortnoxArticle.EUAccount), 6) & "'," & "'" & Left(MelroroCommon.toSQLstr(fortnoxArticle.EUVATAccount), 6) & "'," & "'" & Left(MelroroCommon.toSQLstr(fortnoxArticle.ExportAccount), 6) & "'," & "'" & Left(MelroroCommon.toSQLstr(fortnoxArticle.PurchaseAccount), 6) & "'," & MelroroCommon.toSQLint(houseworkValue) & "," & MelroroCommon.toSQLint(houseworkType) & "," & MelroroCommon.toSQLdec(fortnoxArticle.QuantityInStock) & "" & ")" & "; select scope_identity()", conn2).ExecuteReader
                                    If rs2.Read Then
                                        storeId = rs2.Item(0)
                                    End If
                                    rs2.Close()
                                End If

                                ' The link step runs only when a local article id is known, either
                                ' from the update or from the insert.
                                If storeId > 0 Then

                                    Dim st_no As String = Left(MelroroCommon.toSQLstr(fortnoxArticle.ArticleNumber), 255)

                                    ' Each company has at most one link per local article, which
                                    ' ties it to the imported Fortnox number. The link is looked
                                    ' up by company and article id.
                                    Dim helperQuery As String = "select top 1 id, str_imported_articleno " &
                                        "from article_imported_link with(nolock) " &
                                        "where int_company = " & MelroroCommon.externalSyncConfig.Company & " and str_imported_articleno IS NOT NULL and " &
                                        "int_article = " & MelroroCommon.toSQLint(storeId)

                                    rs2 = New SqlClient.SqlCommand(helperQuery, conn2).ExecuteReader
                                    Dim found As Boolean = rs2.Read
                                    Dim str_imported_articleno As String = If(found, rs2.Item("str_imported_articleno"), String.Empty)
                                    Dim int_storeId As Integer = If(found, rs2.Item("id"), 0)
                                    rs2.Close()

                                    'is the ext not already exist then create it
                                    If Not found Then
                                        Dim q As String = "insert into article_imported_link " &
                                            "(int_company, str_imported_articleno, int_article) " &
                                            "values (" & MelroroCommon.externalSyncConfig.Company & ", '" & MelroroCommon.toSQLstr(st_no) & "', " & MelroroCommon.toSQLint(storeId) & ")"
                                        Call New SqlClient.SqlCommand(q, conn2).ExecuteNonQuery()
                                    ElseIf (fortnoxArticle.Active = "false") Then
                                        ' An existing link is removed when Fortnox reports the
                                        ' article inactive. The article row itself is kept.
                                        Call New SqlClient.SqlCommand(String.Format("delete from article_imported_link where id = {0}", int_storeId), conn2).ExecuteNonQuery()
                                    Else

                                        ' The link is rewritten only when the stored number
                                        ' differs from the current Fortnox number.
                                        If str_imported_articleno <> st_no Then
                                            Call New SqlClient.SqlCommand(String.Format("update article_imported_link SET str_imported_articleno = '{0}' WHERE id = {1}", MelroroCommon.toSQLstr(st_no), MelroroCommon.toSQLint(int_storeId)), conn2).ExecuteNonQuery()
                                        End If

                                    End If

                                End If


                            Catch ex As Exception
                                ' Failures while writing an article or its link are logged and
                                ' swallowed, so the loop goes on and the sync time below is still
                                ' updated.
                                Log.Error("ERROR externalSyncImportFortnox3MelroroArticle: " & ex.Message)
                            End Try
                        End If
                        ' The sync time is updated after every article that passes the note
                        ' filter, including those skipped by the SyncKey check.
                        MelroroSyncHandler.UpdateSyncTime(externalSyncConfig)
NextArticle:
                    End If
                End If
            Next

            ' Paging continues while the next page number is within TotalPages. For example, with
            ' 3 pages the loop reads pages 1 to 3 and stops when currentPage reaches 4.
            currentPage += 1

        Loop While currentPage <= MelroroCommon.toSQLint(articleList.TotalPages)
    End Sub

End Module

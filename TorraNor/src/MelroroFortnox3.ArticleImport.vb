' Imports Fortnox articles into the imported_article table for the configured company. The routine
' pages through the article list, 500 at a time and sorted by article number. It fetches each
' listed article in full and writes the active ones, trying an update first and inserting when
' nothing matched. A normal run asks only for articles changed since the last sync, adjusted by
' ModiefiedTolerance, while a resync asks for every article and inserts without trying an update.
' Errors on the list request end the run early, and only a run that gets through every page
' records a new sync time.
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.Integration.Authentication
Imports Serilog
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq

Partial Module MelroroFortnox3

    Private Sub InvokeFortnox3ArticleImport(ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

        SetConnectionCredentials(externalSyncConfig)

        Dim resync As Boolean = externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        ' initSync receives the resync flag and the target table. The date it returns is used only
        ' in normal mode, as the modified-since filter for the list request.
        Dim lastModified As Date = initSync(externalSyncConfig, resync, "imported_article")

        ' The same connector serves both the list calls and each per-article Get, so HasError and
        ' Error always describe whichever call ran last.
        Dim articleConnector As New ArticleConnector With {.RequestXml = True, .ResponseXml = True}
        Dim fortnoxItems As Entities.Articles, fortnoxItem As Article
        ' In resync mode this filter stays unset, so the list covers every article.
        If resync = False Then articleConnector.LastModified = ModiefiedTolerance(lastModified)

        Dim page As Integer = 1
        Dim limit As Integer = 500
        Dim i As Integer = 0
        Do
            articleConnector.Page = page
            articleConnector.Limit = limit
            ' Limit, sort and order are set again on each round, but only Page changes between
            ' rounds.
            articleConnector.SortBy = Sort.By.Article.ArticleNumber
            articleConnector.SortOrder = Sort.Order.Ascending

            Try
                fortnoxItems = articleConnector.Find()
            Catch ex As IOException
                ' An I/O failure on the list call stops the whole import before UpdateSyncTime, so
                ' the stored sync time stays as it was.
                HandleSynkException(externalSyncConfig, ex.Message)
                Return
            End Try

            If articleConnector.HasError Then
                Dim errmsg = "ERROR externalSyncImportFortnox3Article: " & articleConnector.Error.Message
                HandleSynkException(externalSyncConfig, errmsg)
                Return
            End If

            Dim totalResources As Integer = fortnoxItems.TotalResources

            ' Checks the article numbers of the whole page before any of them is written. A
            ' returned message aborts the run by throwing, which also leaves the sync time
            ' unchanged. When the page has no subset, Nothing is passed in.
            Dim errorMessage As String = FortnoxArticleNumberError(fortnoxItems.ArticleSubset?.Select(Function(item) item.ArticleNumber))

            If errorMessage IsNot Nothing Then
                Throw New Exception(errorMessage)
            End If

            ' A missing subset counts as an empty page, so no article is processed but paging
            ' still advances.
            For Each article In If(fortnoxItems.ArticleSubset, Enumerable.Empty(Of ArticleSubset)())

                Dim succeded As Boolean = True
                Dim tries As Integer = 0
                ' Retries the Get while it throws IOException, six tries at most; then, as a
                ' service error does at once, it skips straight to the next article without writing
                ' it or recording sync time.
                Do
                    Try
                        ' The list entry holds only summary fields, so each article is fetched by
                        ' number to read its accounts, VAT, housework values and Active flag.
                        fortnoxItem = articleConnector.Get(article.ArticleNumber)
                        If articleConnector.HasError Then
                            Log.Information($"{articleConnector.Error.Message}")
                            Continue For
                        End If
                        succeded = True
                    Catch ex As IOException
                        Log.Error(ex, "ERROR " & ex.Message)
                        succeded = False
                        tries += 1
                        If tries > 5 Then Continue For
                    End Try
                Loop Until succeded

                If articleConnector.HasError Then
                    Log.Error("ERROR externalSyncImportFortnox3Article: " & articleConnector.Error.Message)
                    Log.Information("article item: " & article.ArticleNumber & ", " &
                        article.Description & ", " & article.DisposableQuantity & ", " & article.EAN & ", " & article.Housework & ", " & article.PurchasePrice & ", " &
                        article.QuantityInStock & ", " & article.ReservedQuantity & ", " & article.StockPlace & ", " & article.StockValue & ", " & article.Unit & ", " & article.WebshopArticle & ", " & article.url)
                Else

                    ' Inactive articles are neither updated nor inserted, but still count.
                    If fortnoxItem.Active = "true" Then

                        Dim updatedRows As Integer = 0
                        Dim sql As String = ""

                        Dim houseworktype As Integer?
                        ' When Fortnox sends no housework type, the value stays Nothing and is
                        ' handed to toSQLint that way.
                        If String.IsNullOrEmpty(fortnoxItem.HouseWorkType) = False Then houseworktype = ConvertHousworkType(fortnoxItem.HouseWorkType)

                        ' Only the exact string "true" gives 1. Any other value, including
                        ' Nothing, gives 0.
                        Dim housework As Integer = If(fortnoxItem.Housework = "true", 1, 0)

                        ' Text values are bound as parameters and cut to column width by Left. For
                        ' example, an account of "1234567" becomes "123456", and the number and
                        ' name keep at most 255 characters.
                        Dim textParameters As New Dictionary(Of String, String) From {
                            {"@no", Left(fortnoxItem.ArticleNumber, 255)},
                            {"@name", Left(fortnoxItem.Description, 255)},
                            {"@salesaccount", Left(fortnoxItem.SalesAccount, 6)},
                            {"@constructionaccount", Left(fortnoxItem.ConstructionAccount, 6)},
                            {"@euaccount", Left(fortnoxItem.EUAccount, 6)},
                            {"@euvataccount", Left(fortnoxItem.EUVATAccount, 6)},
                            {"@exportaccount", Left(fortnoxItem.ExportAccount, 6)},
                            {"@purchaseaccount", Left(fortnoxItem.PurchaseAccount, 6)}
                        }

                        If resync = False Then
                            ' The update matches on article number and company. Numbers are
                            ' formatted into the SQL text by toSQLdec and toSQLint, while text
                            ' values come from textParameters.
                            sql = "update imported_article set dec_pricebuy = " & toSQLdec(fortnoxItem.PurchasePrice) & ", " &
                                                              "str_name = @name, " &
                                                              "dec_vatpercent = " & toSQLdec(fortnoxItem.VAT) & "," &
                                                              "str_salesaccount = @salesaccount," &
                                                              "str_constructionaccount = @constructionaccount," &
                                                              "str_euaccount = @euaccount," &
                                                              "str_euvataccount = @euvataccount," &
                                                              "str_exportaccount = @exportaccount," &
                                                              "str_purchaseaccount = @purchaseaccount," &
                                                              "int_housework = " & toSQLint(housework) & "," &
                                                              "int_houseworktype = " & toSQLint(houseworktype) & " " &
                                                        "where str_no = @no " &
                                                        "and int_company = '" & RekylCommon.externalSyncConfig.Company & "'"
                            Dim updateCommand As New SqlCommand(sql, conn2)
                            For Each parameter In textParameters
                                updateCommand.Parameters.AddWithValue(parameter.Key, parameter.Value)
                            Next
                            updatedRows = updateCommand.ExecuteNonQuery()
                        End If
                        ' Zero rows means either that the article does not exist yet for this
                        ' company or that a resync is running, since a resync never attempts the
                        ' update. Either way the article is inserted.
                        If updatedRows = 0 Then
                            sql = "INSERT INTO imported_article (int_company, str_no, dec_pricebuy, str_name, dec_vatpercent, str_salesaccount, str_constructionaccount, str_euaccount, str_euvataccount, str_exportaccount, str_purchaseaccount, int_housework, int_houseworktype) values ('" & RekylCommon.externalSyncConfig.Company & "', @no, '" &
                                        toSQLdec(fortnoxItem.PurchasePrice) & "', @name," & toSQLdec(fortnoxItem.VAT) & "," & "@salesaccount," & "@constructionaccount," & "@euaccount," & "@euvataccount," & "@exportaccount," & "@purchaseaccount," & toSQLint(housework) & "," & toSQLint(houseworktype) & ")"
                            Dim insertCommand As New SqlCommand(sql, conn2)
                            For Each parameter In textParameters
                                insertCommand.Parameters.AddWithValue(parameter.Key, parameter.Value)
                            Next
                            updatedRows = insertCommand.ExecuteNonQuery()
                        End If
                        ' More than one affected row means several rows share this article number
                        ' and company. The SQL is logged and the run continues.
                        If updatedRows > 1 Then
                            Log.Information("WARNING! externalSyncImportFortnox3Article: updatedRows = " & updatedRows.ToString & " on " & sql)
                        End If
                    End If

                    ' Counts every article that was fetched without error, whether active or
                    ' inactive.
                    i = i + 1
                End If

            Next

            ' At least one page is always read. With TotalPages 3, pages 1, 2 and 3 are read; page
            ' then becomes 4, and 4 <= 3 ends the loop.
            page = page + 1

        Loop While fortnoxItems Is Nothing OrElse page <= toSQLint(fortnoxItems.TotalPages)
        ' Reached only when every page was read without an early return or a thrown exception.
        RekylSyncHandler.UpdateSyncTime(externalSyncConfig)
    End Sub

End Module

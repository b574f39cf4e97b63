' Imports articles from the Fortnox API into the imported_article table for one sync
' configuration. InvokeFortnox3ArticleImport pages through the article list in ascending
' article-number order, 500 per page, and fetches each listed article's full record. It then
' writes the record through CreateArticleCommand, which binds the same named parameters for both
' the update and the insert statement. A full sync (Status 2) inserts every active article, while
' an incremental sync filters the list by last-modified time, tries an update first and inserts
' only when no row matched. Credentials and initSync are set up before any request, and
' UpdateSyncTime runs after each processed article.
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.Core.Services.ExternalSync
Imports Serilog
Imports System.Data.SqlClient
Imports System.Reflection
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension

Partial Module RekylFortnox3

    Private Sub InvokeFortnox3ArticleImport(externalSyncConfig As ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        Dim initialized As Date = New Date()
        Dim fortnoxArticles As Articles
        ' Status 2 selects a full import; every other status value runs an incremental import.
        Dim isFull As Boolean = externalSyncConfig.Status = 2
        ' The time returned by initSync is the base for the last-modified filter below.
        initialized = initSync(externalSyncConfig, isFull, "imported_article")

        Dim articleService As ArticleConnector = New ArticleConnector() With
        {
            .RequestXml = True,
            .ResponseXml = True
        }

        If Not isFull Then
            ' Only incremental runs filter the list; the cutoff is ModiefiedTolerance applied to
            ' the initSync time, so a full run lists every article.
            articleService.LastModified = ModiefiedTolerance(initialized)
        End If
        Dim currentPage As Integer = 1
        Dim limit As Integer = 500
        Dim rowCount As Integer = 0
        Dim statusMessage As String
        Dim oUpdateSQL As String = ""
        Do
            ' Paging, limit and sort are reapplied on every pass, but only Page changes between
            ' requests.
            articleService.Page = currentPage
            articleService.Limit = limit
            articleService.SortBy = ExternalSync.Fortnox.APILibrary.Sort.By.Article.ArticleNumber
            articleService.SortOrder = ExternalSync.Fortnox.APILibrary.Sort.Order.Ascending
            Try
                fortnoxArticles = articleService.Find()
            Catch ex As IO.IOException
                ' A network failure on the list request is reported through HandleSynkException
                ' and ends the whole import, with no retry, unlike the per-article Get below.
                Call HandleSynkException(externalSyncConfig, ex.Message)
                Exit Do
            End Try
            If articleService.HasError Then
                Dim errorMessage As String = "ERROR externalSyncImportFortnox3Article: " & articleService.Error.Message
                Call HandleSynkException(externalSyncConfig, errorMessage)
                Exit Do
            End If
            Dim totalRows As Integer = fortnoxArticles.TotalResources
            ' The article numbers of the whole page are checked before any of them is written. A
            ' non-Nothing message throws, so no article on that page is stored. With a missing
            ' subset, the null-conditional passes Nothing to the check.
            statusMessage = FortnoxArticleNumberError(fortnoxArticles.ArticleSubset?.Select(Function(item) item.ArticleNumber))
            If statusMessage IsNot Nothing Then
                Throw New Exception(statusMessage)
            End If
            ' A page with no subset yields no iterations instead of failing.
            For Each fortnoxArticle As ArticleSubset In If(fortnoxArticles.ArticleSubset, Enumerable.Empty(Of ArticleSubset)())
                Dim success As Boolean = True
                Dim fortnoxArticleUpdated As Article = Nothing
                Dim tries As Integer = 0
                ' Only an IOException leads to another try, six tries at most. An API error, or the
                ' sixth IOException, skips the article through nextObject, so it is neither counted
                ' nor used to update the sync time.
                Do
                    Try
                        fortnoxArticleUpdated = articleService.Get(fortnoxArticle.ArticleNumber)
                        If articleService.HasError Then
                            Log.Information($"{articleService.Error.Message}")
                            GoTo nextObject
                        End If
                        success = True
                    Catch ex As IO.IOException
                        Log.Error(ex, "ERROR " & ex.Message)
                        success = False
                        tries += 1
                        If tries > 5 Then GoTo nextObject
                    End Try
                Loop Until success

                If articleService.HasError Then
                    Log.Error("ERROR externalSyncImportFortnox3Article: " & articleService.Error.Message)
                    Log.Information("article item: " &
                        fortnoxArticle.ArticleNumber & ", " &
                        fortnoxArticle.Description & ", " &
                        fortnoxArticle.DisposableQuantity & ", " &
                        fortnoxArticle.EAN & ", " &
                        fortnoxArticle.Housework & ", " &
                        fortnoxArticle.PurchasePrice & ", " &
                        fortnoxArticle.QuantityInStock & ", " &
                        fortnoxArticle.ReservedQuantity & ", " &
                        fortnoxArticle.StockPlace & ", " &
                        fortnoxArticle.StockValue & ", " &
                        fortnoxArticle.Unit & ", " &
                        fortnoxArticle.WebshopArticle & ", " &
                        fortnoxArticle.url)
                Else
                    ' Active is compared as the string "true". Inactive articles are not written,
                    ' but they still reach rowCount and UpdateSyncTime below.
                    If fortnoxArticleUpdated.Active = "true" Then
                        Dim rows As Integer = 0
                        oUpdateSQL = ""
                        Dim houseworkType As Integer? = Nothing
                        ' A missing or empty housework type stays Nothing and is handed to
                        ' toSQLint as such.
                        If Not String.IsNullOrEmpty(fortnoxArticleUpdated.HouseWorkType) Then
                            houseworkType = ConvertHousworkType(fortnoxArticleUpdated.HouseWorkType)
                        End If

                        ' Any Housework value other than the exact string "true" is stored as 0.
                        Dim housework As Integer = If(fortnoxArticleUpdated.Housework = "true", 1, 0)

                        'Update article
                        If Not isFull Then
                            ' The update matches on article number and company. In a full sync it
                            ' is skipped, so rows stays 0 and every active article goes to the
                            ' insert.
                            oUpdateSQL = "update imported_article set " &
                                "dec_pricebuy = " & toSQLdec(fortnoxArticleUpdated.PurchasePrice) & ", " &
                                "str_name = @name, " &
                                "dec_vatpercent = " & toSQLdec(fortnoxArticleUpdated.VAT) & "," &
                                "str_salesaccount = @salesaccount," &
                                "str_constructionaccount = @constructionaccount," &
                                "str_euaccount = @euaccount," &
                                "str_euvataccount = @euvataccount," &
                                "str_exportaccount = @exportaccount," &
                                "str_purchaseaccount = @purchaseaccount," &
                                                            "int_housework = " & toSQLint(housework) & "," &
                                                            "int_houseworktype = " & toSQLint(houseworkType) & " " &
                                "where str_no = @no " &
                                "and int_company = '" & RekylCommon.externalSyncConfig.Company & "'"
                            Using command As SqlCommand = CreateArticleCommand(oUpdateSQL, fortnoxArticleUpdated)
                                rows = command.ExecuteNonQuery
                            End Using
                        End If
                        ' Zero rows means either a full sync or an incremental update that found
                        ' no existing article with this number for the company.
                        If rows = 0 Then
                            oUpdateSQL = "INSERT INTO imported_article (int_company, str_no, dec_pricebuy, str_name, dec_vatpercent, " &
                               "str_salesaccount, str_constructionaccount, str_euaccount, str_euvataccount, str_exportaccount, str_purchaseaccount, " &
                               "int_housework, int_houseworktype) values ('" &
                               RekylCommon.externalSyncConfig.Company & "', @no, '" &
                               toSQLdec(fortnoxArticleUpdated.PurchasePrice) & "', @name," & toSQLdec(fortnoxArticleUpdated.VAT) & "," &
                               "@salesaccount," &
                               "@constructionaccount," &
                               "@euaccount," &
                               "@euvataccount," &
                               "@exportaccount," &
                               "@purchaseaccount," &
                                            toSQLint(housework) & "," &
                                           toSQLint(houseworkType) & "" &
                               ")"
                            Using command As SqlCommand = CreateArticleCommand(oUpdateSQL, fortnoxArticleUpdated)
                                rows = command.ExecuteNonQuery
                            End Using
                        End If

                        ' More than one affected row means the same number exists several times
                        ' for the company. oUpdateSQL holds whichever statement ran last, update
                        ' or insert.
                        If rows > 1 Then
                            Log.Information("WARNING! externalSyncImportFortnox3Article: updatedRows = " & rows & " on " & oUpdateSQL)
                        End If

                    End If

                    rowCount += 1
                    ' The sync time is updated after each article rather than once at the end, so
                    ' it has already been updated for earlier articles if a later one throws.
                    Call UpdateSyncTime(externalSyncConfig)
                End If
nextObject:
            Next
            ' The loop repeats while the page counter is within TotalPages. For example, with
            ' TotalPages 3, pages 1, 2 and 3 are fetched, the counter reaches 4 and the loop
            ' stops.
            currentPage += 1
        Loop While fortnoxArticles Is Nothing OrElse currentPage <= toSQLint(fortnoxArticles.TotalPages)
    End Sub

    ''' <summary>
    ''' Builds a command on conn2 with the parameter set shared by the update and the insert
    ''' statements, so both use identical names and truncation. ExecuteNonQuery needs conn2 to be
    ''' open, and the caller disposes the command through Using.
    ''' </summary>
    Private Function CreateArticleCommand(sql As String, article As Article) As SqlCommand
        Dim command As New SqlCommand(sql, conn2)
        ' Values are cut to column-sized lengths, 255 characters for number and name and 6 for
        ' accounts, so an account "30011234" is stored as "300112".
        command.Parameters.AddWithValue("@no", Left(article.ArticleNumber, 255))
        command.Parameters.AddWithValue("@name", Left(article.Description, 255))
        command.Parameters.AddWithValue("@salesaccount", Left(article.SalesAccount, 6))
        command.Parameters.AddWithValue("@constructionaccount", Left(article.ConstructionAccount, 6))
        command.Parameters.AddWithValue("@euaccount", Left(article.EUAccount, 6))
        command.Parameters.AddWithValue("@euvataccount", Left(article.EUVATAccount, 6))
        command.Parameters.AddWithValue("@exportaccount", Left(article.ExportAccount, 6))
        command.Parameters.AddWithValue("@purchaseaccount", Left(article.PurchaseAccount, 6))
        Return command
    End Function
End Module

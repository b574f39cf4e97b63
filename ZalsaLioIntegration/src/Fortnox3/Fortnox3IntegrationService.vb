' Imports articles from the Fortnox 3 API into the imported_article table for one company's sync
' configuration. The constructor stores injected delegates for logging, error reporting, sync-time
' updates and value conversion, together with the resync status code and a SQL connection, and
' every method uses them. InvokeFortnox3ArticleImport first sets the API credentials and gets the
' modified-since cutoff from initSync. It then pages through the article list, fetches each
' article in detail, buffers the mapped rows and flushes them in batches through
' SaveArticleBufferToDb. That method opens its own context from dsn, which the constructor does
' not assign, so dsn must be set before an import runs.
Imports ZalsaLio.Data
Imports system.Data.SqlClient
Imports ZalsaLio.Data.Models
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort


Namespace Fortnox3
Public Class Fortnox3IntegrationService

    Public Property conn As SqlConnection
    Public Property dsn As String
    ''' <summary>
    ''' When a config's int_status equals this value, the import runs as a full resync instead of an
    ''' incremental run.
    ''' </summary>
    Public externalSyncStatusResync As Integer

#Region "Actions from service injection"
    'Action that handles exception caught during sync
    Public HandleSynkException As Action(Of ZalsaLio.Data.external_sync_config, String)
    'Action that handles updating the sync configuration for integration Fortnox 3
    Public UpdateSyncTime As Action(Of ZalsaLio.Data.external_sync_config)
    'Main Service logging Action to use for logging to file
    Public log As Action(Of String)
    'Database utility functions to use in Fortnox Integration Service
    Public toSQLstr As Func(Of Object, String)
    ''' <summary>
    ''' Converts the API's TotalPages value into the upper bound of the paging loop.
    ''' </summary>
    Public toSQLint As Func(Of Object, Integer)
    ''' <summary>
    ''' Converts the purchase price before it is stored in dec_pricebuy.
    ''' </summary>
    Public toSQLdec As Func(Of Object, Double)

    ''' <summary>
    ''' Only stores its arguments and opens nothing; the connection is opened on demand by initSync.
    ''' </summary>
    Public Sub New(handleSynkExceptionArg As Action(Of ZalsaLio.Data.external_sync_config, String),
                   updateSyncTimeArg As Action(Of ZalsaLio.Data.external_sync_config),
                   logArg As Action(Of String),
                   toSqLstrArg As Func(Of Object, String),
                   toSqLintArg As Func(Of Object, Integer),
                   toSqLdecArg As Func(Of Object, Double),
                   externalSyncStatusResyncArg As Integer,
                   connArg As SqlConnection)

        Me.HandleSynkException = handleSynkExceptionArg
        Me.UpdateSyncTime = updateSyncTimeArg
        Me.log = logArg
        toSQLstr = toSqLstrArg
        toSQLint = toSqLintArg
        toSQLdec = toSqLdecArg
        Me.externalSyncStatusResync = externalSyncStatusResyncArg
        Me.conn = connArg
    End Sub
#End Region

    ''' <summary>
    ''' Sets the static ConnectionCredentials members from the config: str_parameter2 holds the
    ''' token and str_parameter1 holds the secret. The caller runs this before it builds the
    ''' connector.
    ''' </summary>
    Private Sub SetConnectionCredentials(syncConfig As ZalsaLio.Data.external_sync_config)
        Dim accessToken As String = syncConfig.str_parameter2
        Dim clientSecret As String = syncConfig.str_parameter1

        ConnectionCredentials.AccessToken = accessToken
        ConnectionCredentials.ClientSecret = clientSecret
    End Sub

    ''' <summary>
    ''' Returns the cutoff for changed articles. On resync it also deletes the company's rows from
    ''' the given table, except rows whose int_nodelete is set to a non-zero value. The table name
    ''' "article" is exempt from this delete.
    ''' </summary>
    Private Function initSync(syncConfig As external_sync_config, resync As Boolean, table As String) As DateTime
        Dim lastModified As DateTime
        If resync Then
            log("resync")
            ' The resync cutoff is not used by the caller, because LastModified is set only on
            ' incremental runs.
            lastModified = New DateTime(1970, 1, 1, 0, 0, 0, 0).ToLocalTime()
            If Not table = "article" Then
                ' Opens the shared connection only when it is not already open and closes it after
                ' the delete, so the connection ends up closed either way.
                If conn.State <> ConnectionState.Open Then
                    conn.Open()
                End If
                Dim c As New SqlCommand("DELETE FROM " & table & " WHERE isnull(int_nodelete, 0) = 0 and int_company = @int_company", conn)
                ' If int_company is null, DBNull is bound; under standard SQL null comparison the
                ' equality then matches no rows.
                c.Parameters.AddWithValue("@int_company", If(syncConfig.int_company.HasValue, CObj(syncConfig.int_company.Value), DBNull.Value))
                c.ExecuteNonQuery()
                conn.Close()
            End If
        Else
            ' Goes back 30 minutes from the last run, so changes near the previous run's end are
            ' fetched again. Example: last run 12:00 gives 11:30. Without a last run, everything
            ' since 1970 is fetched.
            lastModified = If(syncConfig.time_lastrun.HasValue, syncConfig.time_lastrun.Value.AddMinutes(-30), New DateTime(1970, 1, 1, 0, 0, 0, 0).ToLocalTime())
        End If
        Return lastModified
    End Function

#Region "Integration Fortnox 3 Articles"

    Public Sub InvokeFortnox3ArticleImport(syncConfig As ZalsaLio.Data.external_sync_config)
        SetConnectionCredentials(syncConfig)

        Dim resync As Boolean = syncConfig.int_status = externalSyncStatusResync
        Dim lastModified As DateTime = initSync(syncConfig, resync, "imported_article")

        Dim articleConnector As New ArticleConnector() With {
            .RequestXml = CStr(True),
            .ResponseXml = CStr(True)
        }
        ' On a resync LastModified stays unset, so the connector is given no modified-since
        ' filter.
        If Not resync Then articleConnector.LastModified = lastModified

        Dim page As Integer = 1
        Dim limit As Integer = 500 'Antal per sidanrop

        Dim articles As New Articles()
        ' Gå igenom alla sidor
        Dim counter = 0
        Dim articleBuffer = New List(Of imported_article)
        Dim articleBufferObjects = New List(Of Entities.Article)
        ' The loop runs at least once and continues while page is at most TotalPages from the
        ' latest response. For example, with TotalPages 3 it fetches pages 1, 2 and 3.
        Do
            articleConnector.Page = page
            articleConnector.Limit = limit
            articleConnector.SortBy = By.Article.ArticleNumber
            articleConnector.SortOrder = Order.Ascending
            Try
                'Find the articles in the Fortnox API
                articles = articleConnector.Find()
            Catch ex As IO.IOException
                HandleSynkException(syncConfig, ex.Message)
                ' A failed page request stops paging, but rows already buffered are still saved
                ' after the loop.
                Exit Do ' innehåll ser så här ut <Fault></Fault>
            End Try

            If articleConnector.HasError Then
                HandleSynkException(syncConfig, $"ERROR externalSyncImportFortnox3Article: {articleConnector.[Error].Message}")
                Exit Do
            End If
            Dim totalResources = articles.TotalResources

            For Each articleSubset As ArticleSubset In articles.ArticleSubset
                Dim tempArticle As Entities.Article = Nothing
                Dim done = True
                Dim tries = 0
                ' Loop as long as we dont have a successful get
                Do
                    ' An IOException retries the same article, six tries at most; the sixth skips
                    ' it without buffering it.
                    Try
                        ' Hämta detaljer för hver artikel genom dens ID eller artikelnummer

                        tempArticle = articleConnector.Get(articleSubset.ArticleNumber)

                        ' An error reported by the detail request is logged, and the article is
                        ' skipped without any retry.
                        If articleConnector.HasError Then
                            log($"{articleConnector.Error.Message}")
                            Continue For
                        End If
                        done = True

                        ' The number is cut to 16 characters and the name to 255. Two article
                        ' numbers that share their first 16 characters therefore map to the same
                        ' stored key.
                        articleBuffer.Add(New imported_article With {
                            .int_company = syncConfig.int_company,
                            .str_no = Left(toSQLstr(tempArticle.ArticleNumber), 16),
                            .dec_pricebuy = toSQLdec(tempArticle.PurchasePrice),
                            .str_name = Left(toSQLstr(tempArticle.Description), 255)
                        })
                    Catch ex As IO.IOException
                        HandleSynkException(syncConfig, $"ERROR  {ex.Message}")
                        ' Retry
                        done = False
                        tries += 1
                        If tries > 5 Then Continue For
                    End Try
                Loop Until done

                If articleConnector.HasError Then
                    HandleSynkException(syncConfig, $"ERROR externalSyncImportFortnox3Article: {articleConnector.[Error].Message}, article item: {articleSubset.ArticleNumber}, " & $" {articleSubset.Description}, {articleSubset.DisposableQuantity}, " & $"{articleSubset.EAN}, {articleSubset.Housework}, {articleSubset.PurchasePrice}, {articleSubset.QuantityInStock}, " & $"{articleSubset.ReservedQuantity}, {articleSubset.StockPlace}, {articleSubset.StockValue}, " & $"{articleSubset.Unit}, {articleSubset.WebshopArticle}, {articleSubset.url}")
                    Continue For
                End If

                ' The check runs after each added row, so batches are flushed at exactly 101 rows.
                ' Whatever is left over is saved after the paging loop.
                If articleBuffer.Count > 100 Then
                    SaveArticleBufferToDb(articleBuffer, syncConfig)
                    articleBuffer.Clear()
                    articleBufferObjects.Clear()
                End If

                counter = counter + 1
                ' The sync time is refreshed after every processed article.
                UpdateSyncTime(syncConfig)
            Next
            page += 1
        Loop While page <= toSQLint(articles.TotalPages)
        If articleBuffer.Count > 0 Then
            SaveArticleBufferToDb(articleBuffer, syncConfig)
            articleBufferObjects.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Upserts each buffered row by article number and company. A new row is added when none
    ''' matches; otherwise only price and name are overwritten. All changes are committed with a
    ''' single SaveChanges, and SingleOrDefault throws if two stored rows share the same number and
    ''' company.
    ''' </summary>
    Private Sub SaveArticleBufferToDb(ByVal importedArticleBuffer As List(Of imported_article), ByVal syncConfig As external_sync_config)
        Using ctx As New MelroroContext(dsn)
            For Each importedArticle As imported_article In importedArticleBuffer
                Dim existing = ctx.imported_article.SingleOrDefault(Function(a) a.str_no = importedArticle.str_no And a.int_company = syncConfig.int_company)
                If existing Is Nothing Then
                    ctx.imported_article.Add(importedArticle)
                Else
                    existing.dec_pricebuy = importedArticle.dec_pricebuy
                    existing.str_name = importedArticle.str_name
                End If
            Next
            ctx.SaveChanges()

        End Using

    End Sub

#End Region

#Region "Integration Fortnox 3 Customers"

#End Region

End Class
End Namespace

Imports System.Data.SqlClient
Imports System.Net.Http
Imports ZalsaLio.Data
Imports ZalsaLio.Data.Models
Imports ZalsaLio.Integration.Dynamics.Nav.Actions
Imports ZalsaLio.Integration.Dynamics.Nav.Actions.Endpoints
Imports ZalsaLio.Integration.Dynamics.Nav.Models
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Partial Module NavIntegration

    ''' <summary>
    ''' The sync loop's NAV step for the running config. 189 (ExportDynamicsNav) hands the
    ''' company's queued external_sync rows to processEntryNav on the other handlers' retry
    ''' schedule. The import types read their OData resource (Parameter1 base URL, Parameter2
    ''' domain/user, Parameter3 password) page by page through NavImporter and add or update
    ''' rows with the endpoint's mapping; status 2 re-reads everything. A handler passed in
    ''' replaces the credentials. Types without an endpoint mapping in the tree do nothing.
    ''' </summary>
    Public Sub SyncHandlerNav(httpClientHandler As HttpMessageHandler)
        Dim cfg = __global__externalSyncConfig
        Dim company As Integer = CInt(cfg.Company)
        If cfg.ResourceType = ExternalSyncType.ExportDynamicsNav Then
            ExportNav(company)
            Return
        End If
        ' Parameter2 is split on "/", with the domain taken from the first part and the user name
        ' from the last. For example, "dom/user" gives domain "dom" and user "user", while a value
        ' with no slash gives the same string for both. A null Parameter2 becomes one empty part.
        Dim user = If(cfg.Parameter2, "").Split("/"c)
        ' resync goes both to the importer and to the since/filter helpers below, so status 2
        ' affects the request and the date filter alike.
        Dim resync As Boolean = MelroroSyncHandler.int_status = 2
        Dim importer As New NavImporter(httpClientHandler, AddressOf Log.Information, sync_debug) With {
            .BaseUrl = cfg.Parameter1, .Domain = user(0), .UserName = user.Last(), .Password = cfg.Parameter3, .TempFolder = TEMP_FOLDER, .Resync = resync}
        ' Each lambda runs only when a branch calls it with its table name, so only the branch
        ' taken does a last-sync lookup. The 1980 date is passed as the default to
        ' GetLastSyncTimeOrDefault.
        Dim since = Function(table As String) GetFromDate(table, GetLastSyncTimeOrDefault(New Date(1980, 1, 2), "SyncHandlerNav"), resync, company)
        ' Master-data branches filter with GetFilterString, while invoices, vouchers and payments
        ' use the posting-date variant below.
        Dim changed = Function(table As String) GetFilterString(resync, since(table))
        Dim posted = Function(table As String) GetFilterStringPostingDate(resync, since(table))
        Try
            Select Case cfg.ResourceType
                Case ExternalSyncType.ImportDynamicsNavCustomer 'Customers
                    ImportNav(Of imported_customer)(importer, New NavCustomerList(), changed("imported_customer"),
                        Function(db) db.imported_customer.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_no = e("No"),
                        Function(e) MapToImportedCustomer(company, e), AddressOf SetDataOnCustomerInDb)
                Case ExternalSyncType.ImportDynamicsNavArticle 'Articles
                    Dim items = New NavItemList()
                    ImportNav(Of imported_article)(importer, items, changed("imported_article"),
                        Function(db) db.imported_article.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_no = e("No"),
                        Function(e) items.MapToImportedEntity(company, e), Sub(e, x) items.SetDataOnEntityInDb(e, x))
                Case ExternalSyncType.ImportDynamicsNavRekylArticle 'Articles of the program, items and resources, linked to the imported numbers
                    ' The filter is built once before the loop, so all three endpoints use the
                    ' same since date. The scope is db.article without a company condition, so No
                    ' is matched across all articles. The link runs after each page is saved.
                    Dim filter = changed("article")
                    ' endpoint is typed As Object, so MapToImportedEntity and SetDataOnEntityInDb
                    ' are late-bound and resolved at run time for each of the three types.
                    For Each endpoint As Object In {New NavItemList(), New NavResource(), New NavResourceGroupList()}
                        ImportNav(Of article)(importer, endpoint, filter,
                            Function(db) db.article,
                            Function(x, e) x.str_no = e("No"),
                            Function(e) endpoint.MapToImportedEntity(e), Sub(e, x) endpoint.SetDataOnEntityInDb(e, x),
                            Sub(db, x) UpdateImportedArticleLink(db, x, company))
                    Next
                Case ExternalSyncType.ImportDynamicsNavInvoice 'Invoices and credit memos
                    Dim filter = posted("imported_invoice")
                    For Each endpoint As Object In {New NavSalesInvoiceHeader(), New NavSalesCreditMemoHeader()}
                        ' Invoices are stored as "F" and credit memos as "K". The match uses
                        ' number plus type, so an invoice and a credit memo with the same number
                        ' stay separate rows. A non-numeric No makes CInt throw, which ends the
                        ' whole import in the catch below.
                        Dim type = If(TypeOf endpoint Is NavSalesInvoiceHeader, "F", "K")
                        ImportNav(Of imported_invoice)(importer, endpoint, filter,
                            Function(db) db.imported_invoice.Where(Function(x) x.int_company = company),
                            Function(x, e) x.int_documentno.Equals(CInt(e("No"))) AndAlso x.str_invoicetype = type,
                            Function(e) endpoint.MapToImportedInvoice(company, e, 0, 0, 0, "", CDec(Val(e("Amount")))),
                            Sub(e, x) endpoint.SetDataOnInvoiceInDb(e, x, 0, 0, 0, "", CDec(Val(e("Amount")))))
                    Next
                Case ExternalSyncType.ImportDynamicsNavSupplierinvoice 'Supplier invoices and credit memos
                    Dim filter = posted("imported_supplierinvoice")
                    For Each endpoint As Object In {New NavPurchaseInvoiceHeader(), New NavPurchaseCreditMemoHeader()}
                        Dim type = If(TypeOf endpoint Is NavPurchaseInvoiceHeader, "F", "K")
                        ImportNav(Of imported_supplierinvoice)(importer, endpoint, filter,
                            Function(db) db.imported_supplierinvoice.Where(Function(x) x.int_company = company),
                            Function(x, e) x.int_documentno.Equals(CInt(e("No"))) AndAlso x.str_supplierinvoicetype = type,
                            Function(e) endpoint.MapToSupplierinvoice(company, e), Sub(e, x) endpoint.SetDataOnEntityInDb(e, x))
                    Next
                Case ExternalSyncType.ImportDynamicsNavVoucher 'Vouchers
                    Dim entries = New NavGeneralLedgerEntries()
                    ' No update action is passed, so an existing voucher with the same Entry_No is
                    ' left as it is and only new entries are added.
                    ImportNav(Of imported_voucher)(importer, entries, posted("imported_voucher"),
                        Function(db) db.imported_voucher.Where(Function(x) x.int_company = company),
                        Function(x, e) x.int_row.Equals(CInt(e("Entry_No"))),
                        Function(e) entries.MapToImportedVoucher(company, e, 0, 0, 0, ""), Nothing)
                Case ExternalSyncType.ImportDynamicsNavProjects 'Projects
                    Dim projects = New NavJobProjectList()
                    ImportNav(Of imported_project)(importer, projects, changed("imported_project"),
                        Function(db) db.imported_project.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_code_of_project = e("No"),
                        Function(e) projects.MapToImportedProject(company, e), Sub(e, x) projects.SetDataOnEntryInDb(e, x))
                Case ExternalSyncType.ImportDynamicsNavSuppliers 'Suppliers
                    Dim vendors = New NavVendorList()
                    ImportNav(Of imported_supplier)(importer, vendors, changed("imported_supplier"),
                        Function(db) db.imported_supplier.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_number = e("No"),
                        Function(e) vendors.MapToImportedSupplier(company, e), Sub(e, x) vendors.SetDataOnSupplierInDb(e, x))
                Case ExternalSyncType.ImportDynamicsNavAccounts 'Accounts
                    Dim accounts = New NavGlAccount()
                    ImportNav(Of imported_account)(importer, accounts, changed("imported_account"),
                        Function(db) db.imported_account.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_number = e("No"),
                        Function(e) accounts.MapToImportedAccount(company, e), Sub(e, x) accounts.SetDataOnAccountInDb(e, x))
                Case ExternalSyncType.ImportDynamicsNavPrice 'Prices; expired ones are removed afterwards
                    Dim prices = New NavItemPricetemplateLines()
                    ImportNav(Of imported_price)(importer, prices, changed("imported_price"),
                        Function(db) db.imported_price.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_pricelist = e("Template") AndAlso x.str_no = e("Item_No"),
                        Function(e) prices.MapToImportedPrice(company, e), Sub(e, x) prices.SetDataOnEntityInDb(e, x))
                    ' Runs only if the price import finished without an exception; an exception
                    ' jumps to the catch and skips the purge.
                    PurgeExpiredPrices(company)
                Case ExternalSyncType.ImportDynamicsNavPricelist 'Price lists
                    Dim lists = New NavPriceList()
                    ImportNav(Of imported_pricelist)(importer, lists, changed("imported_pricelist"),
                        Function(db) db.imported_pricelist.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_no = e("Code"),
                        Function(e) lists.MapToImportedPricelist(company, e), Sub(e, x) lists.SetDataOnEntityInDb(e, x))
                Case ExternalSyncType.ImportDynamicsNavSupplierinvoicePayment 'Supplier invoice payments
                    Dim payments = New NavDetailedVendorLedgerEntries()
                    ImportNav(Of imported_supplierinvoice_payment)(importer, payments, posted("imported_supplierinvoice_payment"),
                        Function(db) db.imported_supplierinvoice_payment.Where(Function(x) x.int_company = company),
                        Function(x, e) x.int_rownum.Equals(CInt(e("Entry_No"))),
                        Function(e) payments.MapToSupplierinvoicePayment(company, e), Sub(e, x) payments.SetDataOnEntryinDb(e, x))
                Case ExternalSyncType.ImportDynamicsNavArticleAlias 'Article aliases
                    Dim aliases = New NavArticleAlias()
                    ImportNav(Of imported_article_alias)(importer, aliases, changed("imported_article_alias"),
                        Function(db) db.imported_article_alias.Where(Function(x) x.int_company = company),
                        Function(x, e) x.str_customer_no = e("Cross_Reference_Type_No") AndAlso x.str_article_no = e("Item_No"),
                        Function(e) aliases.MapToImportedArticleAlias(company, e), Sub(e, x) aliases.SetDataOnEntityInDb(e, x))
                Case ExternalSyncType.ImportDynamicsNavDiscount 'Customer prices and line discounts, one row per article and customer
                    Dim filter = changed("imported_discount")
                    ' Both endpoints match on article plus Sales_Code. The second ImportNav call
                    ' reloads its scope after the first has saved, so a line discount for the same
                    ' article and customer updates the row the price created.
                    For Each endpoint As Object In {New NavPrice(), New NavRowDiscount()}
                        ' Price entries carry the article in Item_No, line discounts in Code.
                        Dim articleField = If(TypeOf endpoint Is NavPrice, "Item_No", "Code")
                        ImportNav(Of imported_discount)(importer, endpoint, filter,
                            Function(db) db.imported_discount.Where(Function(x) x.int_company = company),
                            Function(x, e) x.str_article_no = e(articleField) AndAlso x.str_customer_no = e("Sales_Code"),
                            Function(e) endpoint.MapToImportedDiscount(company, e), Sub(e, x) endpoint.SetDataOnEntityInDb(e, x))
                    Next
                ' Unmapped types leave here, before time_sync is touched.
                Case Else
                    Return
            End Select
            ' Reached only when the selected import finished without an exception; a failure goes
            ' to HandleSynkException and leaves time_sync unchanged.
            Dim cmd As New SqlCommand("update external_sync_config set time_sync = getdate() where id = @id", conn3)
            cmd.Parameters.AddWithValue("@id", cfg.Id)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The null-conditional yields Nothing when there is no inner exception, which
            ' interpolates as an empty string.
            HandleSynkException(cfg, $"NAV import {cfg.ResourceType}: {ex.Message} {ex.InnerException?.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Reads one resource page by page (MaxItemsPerPage rows; 0 means one request). Each entry
    ''' updates the row of scope it matches, or adds a row; link runs on each stored row once it
    ''' has its id. Every page is saved on its own.
    ''' </summary>
    Private Sub ImportNav(Of T As Class)(importer As NavImporter, endpoint As NavEndpointBase, filter As String,
                                         scope As Func(Of MelroroContext, IQueryable(Of T)), match As Func(Of T, Content, Boolean),
                                         create As Func(Of Content, T), update As Action(Of Content, T),
                                         Optional link As Action(Of MelroroContext, T) = Nothing)
        Dim name = GetSyncDisplayName("externalSyncImportNav" & endpoint.ResourceName)
        ' When MaxItemsPerPage is 0 or less, pageSize stays empty, so no Top is sent and the Loop
        ' While condition stops after the first request.
        Dim pageSize As Integer? = If(endpoint.MaxItemsPerPage > 0, endpoint.MaxItemsPerPage, New Integer?)
        Dim processed = 0, count = 0
        LogSyncStart(name)
        Using db = CreateRekylContext()
            ' All scoped rows are loaded once and each entry is matched against them by a linear
            ' scan in memory. Newly added rows are appended to this list, so a repeated key later
            ' in the feed, even on a later page, updates that row instead of adding a second one.
            Dim rows = scope(db).ToList()
            Do
                ' Skip advances by the rows already read. With a page size of 100, the requests
                ' use Skip 0, 100, 200 and so on, and a page of 37 ends the loop. When the total
                ' is an exact multiple of the page size, one extra request returns no entries.
                ' .Result blocks and wraps failures, which is why the caller also logs the inner
                ' message.
                Dim feed = importer.GetResources(endpoint, New PaginationInfo With {.Top = pageSize, .Skip = processed, .Filters = filter}).Result
                count = feed.Entries.Count
                ' An empty page leaves before any progress log or save.
                If count = 0 Then Exit Do
                LogProgressStatus(name, processed, count)
                Dim stored As New List(Of T)
                For Each entry In feed.Entries
                    Dim row = rows.FirstOrDefault(Function(x) match(x, entry))
                    If row Is Nothing Then
                        ' The added entity is kept in rows so later entries with the same key find
                        ' it without a database query.
                        row = db.Set(Of T)().Add(create(entry))
                        rows.Add(row)
                    ElseIf update IsNot Nothing Then
                        update(entry, row)
                    End If
                    ' stored holds both new and updated rows of this page, so the link runs on
                    ' each of them.
                    stored.Add(row)
                Next
                ' Each page is saved on its own, so pages already saved stay in the database if a
                ' later request or mapping throws.
                db.SaveChanges()
                If link IsNot Nothing Then
                    stored.ForEach(Sub(row) link(db, row))
                    ' A second save persists whatever the link changed, now that the first save
                    ' has written the page's rows.
                    db.SaveChanges()
                End If
                ' A full page keeps the loop going; a short page means the feed is exhausted.
                processed += count
            Loop While pageSize.HasValue AndAlso count = pageSize.Value
        End Using
        LogSyncComplete(name)
    End Sub

    ''' <summary>
    ''' Posts the company's queued external_sync rows one by one (processEntryNav records each
    ''' row's result), counting an attempt first, as the other export handlers do.
    ''' </summary>
    Private Sub ExportNav(company As Integer)
        ' Returns without opening the reader when the company has nothing queued.
        If Not MelroroSyncHandler.externalSyncToProcessExists(company) Then Return
        ' Retry schedule, measured from time_executed: a row with 0 attempts is taken at once, 1
        ' attempt after 600 s (10 minutes), 2 attempts after 7200 s (2 hours) and 3 attempts after
        ' 72000 s (20 hours). Rows with 4 or more attempts are never selected. int_noretry blocks
        ' only rows that have already been tried, so every row gets its first attempt.
        query = New SqlCommand("select * from external_sync with (nolock) where time_completed is null and int_company = @company" &
            " and ( (isnull(int_attempts, 0) = 0) or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600)" &
            " or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) )" &
            " and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) order by int_company, id", conn2)
        query.Parameters.AddWithValue("@company", company)
        ' The reader holds conn2 open while it runs, so the updates inside the loop go through
        ' conn3.
        rs2 = query.ExecuteReader()
        Try
        While rs2.Read()
            ' processEntryNav takes no arguments; id and int_attempts are set here, outside this
            ' method's scope, before it is called.
            id = rs2("id")
            ' Read before the increment below, so it holds the count from before this attempt.
            int_attempts = rs2("int_attempts")
            Log.Information("Begin processing external_sync.id: " & id)
            Try
                ' The attempt is counted before posting, so a row that throws still moves on to
                ' the next step of the retry schedule.
                query = New SqlCommand(IncrementSyncAttemptsSql(id), conn3)
                query.ExecuteNonQuery()
                processEntryNav()
                ' str_synckey ends up holding the id of the last row processed without an
                ' exception.
                query = New SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = @synckey where id = @configid", conn3)
                query.Parameters.AddWithValue("@synckey", id)
                query.Parameters.AddWithValue("@configid", __global__externalSyncConfig.Id)
                query.ExecuteNonQuery()
            Catch ex As Exception
                ' A failure is logged and the loop continues with the next queued row.
                Log.Error(ex, ex.ToString)
            End Try
        End While
        Finally
        ' Closes the reader even when Read or the logging throws, which frees conn2 for later
        ' commands.
        rs2.Close()
        End Try
    End Sub

End Module

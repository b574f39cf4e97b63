Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports Xunit
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary

''' <summary>
''' Fortnox 3 syncs as the program holds them (the built program's MelroroFortnox3), with a LocalServer standing in for
''' the Fortnox API that the connector library sends to.
''' </summary>
<Collection("The program's module state")>
Public Class Fortnox3Tests
    ''' <summary>
    ''' Runs the customer import by reflection on the built program's assembly, sets its shared
    ''' fields directly, and reads back what it stored in imported_customer.
    ''' </summary>
    <Fact>
    Public Sub CustomerImport_ReadsEachListedCustomersDetailsIntoImportedCustomer()
        ' The test needs a reachable SQL Server, so an unset variable fails at once with a clear
        ' message instead of a connection error later.
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        ' A random company id from 100000 upward keeps this run's rows apart from earlier runs in
        ' the same database, because every read filters on int_company.
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' These are the paths the handler is expected to request: one list page naming customers 1
        ' and 2, then the detail of each customer.
        Dim answers As New Dictionary(Of String, String) From {
            {"/3/customers", "{""Customers"":[{""CustomerNumber"":""1""},{""CustomerNumber"":""2""}],""MetaInformation"":{""@TotalResources"":2,""@TotalPages"":1,""@CurrentPage"":1}}"},
            {"/3/customers/1", "{""Customer"":{""CustomerNumber"":""1"",""Name"":""Bygg AB"",""City"":""Lund"",""Active"":true}}"},
            {"/3/customers/2", "{""Customer"":{""CustomerNumber"":""2"",""Name"":""Anna A"",""City"":""Umeå"",""Active"":false,""Type"":""PRIVATE""}}"}}
        ' The answer is chosen by path only, so query strings such as page numbers are ignored. A
        ' path not in answers gets 404 with an empty body.
        Using fortnox As New LocalServer(Sub(c) LocalServer.Reply(c, If(answers.ContainsKey(c.Request.Url.AbsolutePath), 200, 404), If(answers.ContainsKey(c.Request.Url.AbsolutePath), answers(c.Request.Url.AbsolutePath), "")))
            ' Points the connector library at the local server for every request it makes in this
            ' test.
            ConnectionSettings.BaseUrl = fortnox.Url
            Using connection As New SqlConnection(sql)
                connection.Open()
                ' Loads the program by assembly name. The three shared fields on its common module
                ' are set before the handler is invoked, so it runs with this test's database,
                ' open connection and config.
                Dim program = Assembly.Load("Melroro.TorraNor")
                Dim common = program.GetType("TorraNor.MelroroCommon")
                common.GetField("dsn").SetValue(Nothing, sql)
                common.GetField("conn2").SetValue(Nothing, connection)
                Dim config = New ExternalSyncConfig With {.Id = 7, .ResourceType = 67, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
                common.GetField("__global__externalSyncConfig").SetValue(Nothing, config)
                ' The handler is shared, so Nothing is the target. An exception it throws reaches
                ' the test wrapped in a TargetInvocationException.
                program.GetType("TorraNor.MelroroFortnox3").GetMethod("syncHandlerFortnox3").Invoke(Nothing, {config})
                Dim rows As New List(Of String)
                ' Ordering by str_no puts customer 1 before customer 2, which matches the order of
                ' the expected array.
                Using reader = New SqlCommand($"select str_no, str_assigner, str_invoice_city, int_private_customer, int_inactive from imported_customer where int_company = {company} order by str_no", connection).ExecuteReader()
                    While reader.Read()
                        rows.Add($"{reader(0)} {reader(1)} {reader(2)} {reader(3)} {reader(4)}")
                    End While
                End Using
                ' Customer 1 has Active true and no Type, so its private and inactive flags are 0
                ' 0. Customer 2 has Type PRIVATE and Active false, so both flags are 1 1.
                Assert.Equal({"1 Bygg AB Lund 0 0", "2 Anna A Umeå 1 1"}, rows)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A failure on a later list page must leave the config's sync time unchanged, so the next run
    ''' asks from the same point again.
    ''' </summary>
    <Fact>
    Public Sub CustomerImport_KeepsTheSyncTimeWhenALaterPageCantBeRead()
        ' Here the program's shared fields are assigned by name instead of through reflection.
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim configId As Integer
        ' The config needs a real row so that the handler has a time_sync to update and the test
        ' can read it back. The batch returns the new row's id.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into external_sync_config (int_company, int_resourcetype, int_status, time_sync) values (@c, 67, 1, '2026-12-01'); select max(id) from external_sync_config", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            configId = CInt(cmd.ExecuteScalar())
        End Using
        ' Page 1 lists customer 1 of two pages; page 2 fails.
        Using fortnox As New LocalServer(Sub(c)
                                             ' The detail of customer 1 is served, and page 1 of
                                             ' the list reports two pages. Every other request,
                                             ' page 2 included, gets 503.
                                             If c.Request.Url.AbsolutePath = "/3/customers/1" Then
                                                 LocalServer.Reply(c, 200, "{""Customer"":{""CustomerNumber"":""1"",""Name"":""Bygg AB"",""City"":""Lund"",""Active"":true}}")
                                             ElseIf c.Request.QueryString("page") = "1" Then
                                                 LocalServer.Reply(c, 200, "{""Customers"":[{""CustomerNumber"":""1""}],""MetaInformation"":{""@TotalResources"":2,""@TotalPages"":2,""@CurrentPage"":1}}")
                                             Else
                                                 LocalServer.Reply(c, 503, "")
                                             End If
                                         End Sub)
            ConnectionSettings.BaseUrl = fortnox.Url
            ' The program's conn2 field gets its own open connection for this run.
            conn2 = New SqlConnection(dsn) : conn2.Open()
            ' Sync holds the same time as the stored row, so an unchanged time_sync afterwards
            ' shows that the handler did not move it.
            Dim config = New ExternalSyncConfig With {.Id = configId, .ResourceType = 67, .Company = company, .Status = 1, .Sync = New DateTime(2026, 12, 1), .Parameter1 = "secret", .Parameter2 = "token"}
            __global__externalSyncConfig = config
            MelroroFortnox3.syncHandlerFortnox3(config)
        End Using
        ' One query returns both the number of stored customers and the stored sync time, cut to
        ' its date by convert style 120.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand($"select (select count(*) from imported_customer where int_company = {company}), (select convert(varchar(10), time_sync, 120) from external_sync_config where id = {configId})", connection)
            connection.Open()
            Using reader = cmd.ExecuteReader()
                reader.Read()
                ' Customer 1 is stored; the next run asks again from 2026-12-01, so the customers of page 2 aren't missed.
                Assert.Equal("1 2026-12-01", $"{reader(0)} {reader(1)}")
            End Using
        End Using
    End Sub

    ''' <summary>The config run as the sync loop runs it (in __global__externalSyncConfig, the program's connections
    ''' open), against a LocalServer that answers each path from answers (404 otherwise) and keeps what was sent;
    ''' returns the rows of query, one "a b c" line each.</summary>
    Private Shared Function RunSync(config As ExternalSyncConfig, answers As Dictionary(Of String, String), sent As List(Of String), query As String) As String
        ' 2100 ms is 100 ms past that window, so a list cached by a previous test no longer
        ' applies.
        Threading.Thread.Sleep(2100) ' the export's list of companies with queued rows is kept for two seconds
        Using fortnox As New LocalServer(Sub(c)
                                             ' The callback can run on a listener thread, so
                                             ' adding to sent is locked. Each entry is method,
                                             ' path and body separated by spaces, which the tests
                                             ' match with StartsWith.
                                             SyncLock sent : sent.Add(c.Request.HttpMethod & " " & c.Request.Url.AbsolutePath & " " & LocalServer.Body(c)) : End SyncLock
                                             ' Only the path selects the answer: 200 with its body
                                             ' if the path is known, otherwise 404 with an empty
                                             ' body.
                                             Dim known = answers.ContainsKey(c.Request.Url.AbsolutePath)
                                             LocalServer.Reply(c, If(known, 200, 404), If(known, answers(c.Request.Url.AbsolutePath), ""))
                                         End Sub)
            ConnectionSettings.BaseUrl = fortnox.Url
            ' Both of the program's connection fields, conn2 and conn3, get fresh open connections
            ' to dsn before the handler runs.
            conn2 = New SqlConnection(dsn) : conn2.Open()
            conn3 = New SqlConnection(dsn) : conn3.Open()
            ' Set before the call so that the shared field and the argument hold the same config.
            __global__externalSyncConfig = config
            MelroroFortnox3.syncHandlerFortnox3(config)
        End Using
        Dim rows As New List(Of String)
        ' The result is read on a separate connection after the handler has returned and the local
        ' server is gone.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand(query, connection)
            connection.Open()
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    ' Byte-array columns, such as a stored PDF, become ASCII text so they compare
                    ' as strings. Other values go through the invariant culture, so a two-decimal
                    ' 600 prints as 600.00. A null or empty column prints as an empty field.
                    rows.Add(String.Join(" ", Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(TypeOf reader(i) Is Byte(), Encoding.ASCII.GetString(reader(i)), Convert.ToString(reader(i), Globalization.CultureInfo.InvariantCulture)))))
                End While
            End Using
        End Using
        ' Rows are joined with ", ", so two rows of three columns read like "7 101 600.00, 7 102
        ' 400.00".
        Return String.Join(", ", rows)
    End Function

    ''' <summary>
    ''' Of two listed invoices, only the one marked Sent is stored. It is split into one
    ''' imported_invoice row per project, and each row is joined to the PDF served from its preview
    ''' path.
    ''' </summary>
    <Fact>
    Public Sub InvoiceImport_StoresEachSentInvoicePerProjectWithThePdfFortnoxServes()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' Builds an invoice detail with the given number and Sent flag. Doubled braces escape the
        ' JSON braces inside the interpolated string. Its two rows put 600 on project 101 and 400
        ' on project 102.
        Dim invoice = Function(no As String, sent As String) $"{{""Invoice"":{{""DocumentNumber"":""{no}"",""CustomerName"":""Bygg AB"",""InvoiceDate"":""2026-12-01"",""DueDate"":""2026-12-31"",""InvoiceType"":""INVOICE"",""Sent"":{sent},""Cancelled"":false," &
            $"""Total"":""1250"",""TotalToPay"":""1250"",""TotalVAT"":""250"",""InvoiceRows"":[{{""Project"":""101"",""TotalExcludingVAT"":""600"",""VAT"":""25""}},{{""Project"":""102"",""TotalExcludingVAT"":""400"",""VAT"":""25""}}]}}}}"
        ' The list names invoices 7 and 8. Only invoice 7 has a preview, since invoice 8 is served
        ' with Sent false.
        Dim answers As New Dictionary(Of String, String) From {
            {"/3/invoices", "{""Invoices"":[{""DocumentNumber"":""7"",""NoxFinans"":false},{""DocumentNumber"":""8"",""NoxFinans"":false}],""MetaInformation"":{""@TotalPages"":1}}"},
            {"/3/invoices/7", invoice("7", "true")}, {"/3/invoices/8", invoice("8", "false")}, {"/3/invoices/7/preview", "%PDF-7"}}
        Dim config = New ExternalSyncConfig With {.ResourceType = 68, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' Invoice 7 gives two rows, 600.00 on 101 and 400.00 on 102, each carrying the preview
        ' bytes. Invoice 8 gives none, or more joined rows would appear.
        Assert.Equal("7 101 600.00 %PDF-7, 7 102 400.00 %PDF-7", RunSync(config, answers, New List(Of String),
            $"select i.int_documentno, i.str_project, i.dec_sum, f.bin_invoice from imported_invoice i join imported_invoice_file f on f.int_company = i.int_company and f.int_documentno = i.int_documentno where i.int_company = {company} order by i.str_project"))
    End Sub

    <Fact>
    Public Sub InvoiceImport_KeepsAnInvoiceWithATextRowAndARowWithoutProject()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' Invoice 9 has three rows: 600 on project 101, a text row with an empty amount and VAT 0,
        ' and 400 with no Project.
        Dim answers As New Dictionary(Of String, String) From {
            {"/3/invoices", "{""Invoices"":[{""DocumentNumber"":""9"",""NoxFinans"":false}],""MetaInformation"":{""@TotalPages"":1}}"},
            {"/3/invoices/9", "{""Invoice"":{""DocumentNumber"":""9"",""CustomerName"":""Bygg AB"",""InvoiceDate"":""2026-12-01"",""DueDate"":""2026-12-31"",""InvoiceType"":""INVOICE"",""Sent"":true,""Cancelled"":false," &
                """Total"":""1250"",""TotalToPay"":""1250"",""TotalVAT"":""250"",""InvoiceRows"":[{""Project"":""101"",""TotalExcludingVAT"":""600"",""VAT"":""25""}," &
                "{""Description"":""Tack för beställningen"",""TotalExcludingVAT"":"""",""VAT"":""0""},{""TotalExcludingVAT"":""400"",""VAT"":""25""}]}}"}}
        Dim config = New ExternalSyncConfig With {.ResourceType = 68, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' The text row yields no stored row. The row without a project is kept with an empty
        ' project, which sorts before 101; this is why "9  400.00" has a double space.
        Assert.Equal("9  400.00, 9 101 600.00", RunSync(config, answers, New List(Of String),
            $"select int_documentno, str_project, dec_sum from imported_invoice where int_company = {company} order by str_project"))
    End Sub

    ''' <summary>
    ''' When the list of supplier invoices cannot be read, the run ends and the stored sync time
    ''' stays at the value inserted below.
    ''' </summary>
    <Fact>
    Public Sub SupplierinvoiceImport_EndsAtAPageItCantReadAndKeepsTheSyncTime()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim configId As Integer
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into external_sync_config (int_company, int_resourcetype, int_status, time_sync) values (@c, 71, 1, '2026-12-01'); select max(id) from external_sync_config", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            configId = CInt(cmd.ExecuteScalar())
        End Using
        Dim config = New ExternalSyncConfig With {.Id = configId, .ResourceType = 71, .Company = company, .Status = 1, .Sync = New DateTime(2026, 12, 1), .Parameter1 = "secret", .Parameter2 = "token"}
        ' The list of supplier invoices isn't served (404).
        Assert.Equal("2026-12-01", RunSync(config, New Dictionary(Of String, String), New List(Of String), $"select convert(varchar(10), time_sync, 120) from external_sync_config where id = {configId}"))
    End Sub

    <Fact>
    Public Sub RekylArticleImport_AddsANewActiveArticleWithItsImportLink()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' The article number comes from the random company id, because the query below finds the
        ' article by str_no alone, with no company filter on article.
        Dim number = $"R{company}"
        Dim answers As New Dictionary(Of String, String) From {
            {"/3/articles", $"{{""Articles"":[{{""ArticleNumber"":""{number}""}}],""MetaInformation"":{{""@TotalResources"":1,""@TotalPages"":1,""@CurrentPage"":1}}}}"},
            {$"/3/articles/{number}", $"{{""Article"":{{""ArticleNumber"":""{number}"",""Description"":""Kabel 3x1,5"",""Unit"":""m"",""Active"":true,""VAT"":""25"",""PurchasePrice"":""12""}}}}"}}
        Dim config = New ExternalSyncConfig With {.Id = 7, .ResourceType = 74, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' The article's description is stored as str_name, and this company's link row holds the
        ' number from the list.
        Assert.Equal($"Kabel 3x1,5 {number}", RunSync(config, answers, New List(Of String),
            $"select a.str_name, l.str_imported_articleno from article a join article_imported_link l on l.int_article = a.id and l.int_company = {company} where a.str_no = '{number}'"))
    End Sub

    <Fact>
    Public Sub InvoicePaymentImport_StoresEachPaymentAndEachOfItsWriteOffsOnItsOwnRow()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim answers As New Dictionary(Of String, String) From {
            {"/3/invoicepayments", "{""InvoicePayments"":[{""Number"":""7""},{""Number"":""8""}],""MetaInformation"":{""@TotalResources"":2,""@TotalPages"":1,""@CurrentPage"":1}}"},
            {"/3/invoicepayments/7", "{""InvoicePayment"":{""Number"":""7"",""InvoiceNumber"":""41"",""AmountCurrency"":""1000"",""PaymentDate"":""2026-12-10"",""WriteOffs"":[{""Amount"":""50""},{""Amount"":""""}]}}"}}
        Dim config = New ExternalSyncConfig With {.Id = 7, .ResourceType = 153, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' Payment 8 can't be fetched (404): it is left out and payment 7 is still stored.
        Assert.Equal("41 7 1000.00, 41 107 50.00, 41 108 0.00", RunSync(config, answers, New List(Of String),
            $"select int_documentno, int_rownum, dec_sum from imported_invoice_payment where int_company = {company} order by int_rownum"))
    End Sub

    ''' <summary>
    ''' A queued customer export is posted to Fortnox, and the customer Fortnox returns, with its
    ''' number, is what gets stored.
    ''' </summary>
    <Fact>
    Public Sub Export_CreatesTheQueuedCustomerAndKeepsItAsFortnoxReturnsIt()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim queued As Integer
        ' The queue row's str_data is a run of tag-delimited fields with no root element. Its only
        ' VAT-related field is int_buildservice 1.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into external_sync (int_company, int_objecttype, int_task, time_created, str_data) values (@c, 0, 0, getdate(), " &
                "'<str_assigner>Bygg AB</str_assigner><str_invoice_city>Lund</str_invoice_city><int_buildservice>1</int_buildservice>'); select max(id) from external_sync", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            queued = CInt(cmd.ExecuteScalar())
        End Using
        Dim sent As New List(Of String)
        ' Only POST /3/customers is answered. Its reply assigns customer number 41 and returns
        ' VATType SEREVERSEDVAT.
        Dim answers As New Dictionary(Of String, String) From {{"/3/customers", "{""Customer"":{""CustomerNumber"":""41"",""Name"":""Bygg AB"",""City"":""Lund"",""Active"":true,""VATType"":""SEREVERSEDVAT"",""Type"":""COMPANY""}}"}}
        Dim config = New ExternalSyncConfig With {.ResourceType = 73, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' The stored row takes 41 from the reply, the build-service flag 1 from the queue, and
        ' inactive 0 from Active true.
        Assert.Equal("41 Bygg AB Lund 1 0", RunSync(config, answers, sent, $"select str_no, str_assigner, str_invoice_city, int_buildservice, int_inactive from imported_customer where int_company = {company}"))
        ' Single also fails if the customer was posted more than once. The posted body must carry
        ' SEREVERSEDVAT as VATType, although the queue held only the build-service flag.
        Assert.Contains("""VATType"":""SEREVERSEDVAT""", sent.Single(Function(s) s.StartsWith("POST /3/customers ")))
        ' The queue row must be marked completed and must hold the returned customer number as its
        ' update id.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand($"select str_updateid from external_sync where id = {queued} and time_completed is not null", connection)
            connection.Open()
            Assert.Equal("41", cmd.ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub Export_SendsTheCustomersThirteenDigitGln()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' The queued customer carries a thirteen-digit e-invoice id, which must be posted as the
        ' GLN.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into external_sync (int_company, int_objecttype, int_task, time_created, str_data) values (@c, 0, 0, getdate(), " &
                "'<str_assigner>Bygg AB</str_assigner><str_einvoice_id>7350053850019</str_einvoice_id>')", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            cmd.ExecuteNonQuery()
        End Using
        Dim sent As New List(Of String)
        Dim answers As New Dictionary(Of String, String) From {{"/3/customers", "{""Customer"":{""CustomerNumber"":""41"",""Name"":""Bygg AB"",""GLN"":""7350053850019""}}"}}
        Dim config = New ExternalSyncConfig With {.ResourceType = 73, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' The returned rows are not checked here; RunSync only runs the export and collects what
        ' was sent.
        RunSync(config, answers, sent, $"select str_no from imported_customer where int_company = {company}")
        Assert.Contains("""GLN"":""7350053850019""", sent.Single(Function(s) s.StartsWith("POST /3/customers ")))
    End Sub

    <Fact>
    Public Sub TimereportExport_ReversesAnEntryThatLeavesInvoicedOnTheProjectItWasBookedOn()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim queued As Integer
        ' The batch adds a voucher condition with debit and credit profit centres. It then queues
        ' a time report entry that moves from status 1 to 0 and from project P1 to P2, with one
        ' row of 2 × 150.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into timereportvoucher_condition (str_profitcentre_debit, str_profitcentre_credit) values ('D1', 'C1'); " &
                "insert into external_sync (int_company, int_objecttype, int_task, time_created, str_data) values (@c, 8, 1, getdate(), " &
                "'<id>5</id><int_status_previous>1</int_status_previous><int_status>0</int_status><str_project_previous>P1</str_project_previous><str_project>P2</str_project>" &
                "<time_date>2026-12-01</time_date><row><str_voucher_account>4010</str_voucher_account><str_voucher_counteraccount>4011</str_voucher_counteraccount>" &
                "<str_name>Arbete</str_name><dec_pricebuy>150</dec_pricebuy><dec_quantity>2</dec_quantity></row>'); select max(id) from external_sync", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            queued = CInt(cmd.ExecuteScalar())
        End Using
        Dim sent As New List(Of String)
        ' The voucher post is answered with number 12 in series A. The queue row is expected to
        ' keep 12 as its update id.
        Dim answers As New Dictionary(Of String, String) From {{"/3/vouchers", "{""Voucher"":{""VoucherNumber"":""12"",""VoucherSeries"":""A""}}"}}
        Dim config = New ExternalSyncConfig With {.ResourceType = 73, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token", .Parameter11 = "A", .Parameter12 = "1"}
        ' The entry was invoiced on P1 and is now neither invoiced nor on P1: one minus post, its debit line on P1.
        Assert.Equal("12", RunSync(config, answers, sent, $"select str_updateid from external_sync where id = {queued} and time_completed is not null"))
        ' Exactly one voucher may be posted.
        Dim voucher = sent.Single(Function(s) s.StartsWith("POST /3/vouchers "))
        ' 2 × 150 = 300 is credited on P1, where the entry was booked, with a zero debit in the
        ' same line.
        Assert.Contains("""Credit"":""300"",""Debit"":""0"",""Project"":""P1""", voucher)
        ' Nothing of the entry's new project reaches the voucher.
        Assert.DoesNotContain("P2", voucher)
    End Sub

    ''' <summary>A credit invoice's row quantity with decimals goes to Fortnox negated, as the program's sv-SE sync
    ''' thread sends it.</summary>
    <Fact>
    Public Sub Export_SendsACreditInvoiceRowsQuantityNegated()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' The queued invoice has type K and one row of quantity 2.5 at price 500. All other fields
        ' are empty or zero.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into external_sync (int_company, int_objecttype, int_task, time_created, str_data) values (@c, 2, 0, getdate(), " &
                "'<str_type_of_invoice>K</str_type_of_invoice><time_date>2026-12-01</time_date><str_paycond>30</str_paycond><str_no>41</str_no><str_assigner>Bygg AB</str_assigner><str_manager>Eva</str_manager><str_invoice_name></str_invoice_name><str_invoice_address1></str_invoice_address1><str_invoice_address2></str_invoice_address2><str_invoice_postcode></str_invoice_postcode><str_invoice_city>Lund</str_invoice_city><str_organisation_number></str_organisation_number><int_constructionvat>0</int_constructionvat><str_project></str_project><str_profitcentre></str_profitcentre><str_pricelist></str_pricelist><str_invoicemarking></str_invoicemarking>' + " &
                "'<row><str_imported_articleno></str_imported_articleno><force_text></force_text><str_name>Arbete</str_name><str_unit>h</str_unit><dec_quantity>2.5</dec_quantity><dec_price>500</dec_price><dec_discount></dec_discount><str_type_of_row></str_type_of_row><int_houseworktype>0</int_houseworktype></row>')", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            cmd.ExecuteNonQuery()
        End Using
        Dim sent As New List(Of String)
        ' The price-list lookup gets an empty list, and the invoice post returns document number
        ' 5.
        Dim answers As New Dictionary(Of String, String) From {{"/3/pricelists", "{""PriceLists"":[]}"}, {"/3/invoices", "{""Invoice"":{""DocumentNumber"":""5""}}"}}
        Dim config = New ExternalSyncConfig With {.ResourceType = 73, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' Under sv-SE the decimal separator is a comma, so the expected "-2.5" shows that the
        ' quantity is written independent of culture. The caller's culture is restored in Finally
        ' even if the run throws.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("sv-SE", False)
        Try
            ' The returned ids are not checked.
            RunSync(config, answers, sent, $"select id from external_sync where int_company = {company}")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The row's 2.5 must go out negated as DeliveredQuantity.
        Assert.Contains("""DeliveredQuantity"":""-2.5""", sent.Single(Function(s) s.StartsWith("POST /3/invoices ")))
    End Sub

    ''' <summary>A new supplier invoice's stored PDF goes to Fortnox through a temp file, which is removed also when
    ''' the archive can't be reached.</summary>
    <Fact>
    Public Sub SupplierinvoiceExport_RemovesTheTempPdfWhenTheArchiveFails()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' Adds a supplier invoice, its stored PDF bytes, and a queue row whose write-back id
        ' points at that supplier invoice.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into supplierinvoice (int_company) values (@c); " &
                "insert into supplierinvoice_blob (int_supplierinvoice, bin_invoice) values ((select max(id) from supplierinvoice), 0x255044462D31); " &
                "insert into external_sync (int_company, int_objecttype, int_task, time_created, [int_writebackid ], str_data) values (@c, 3, 0, getdate(), (select max(id) from supplierinvoice), " &
                "'<int_status>1</int_status><str_invoice_number>F1</str_invoice_number><dec_total>1250</dec_total><dec_vat_amount>250</dec_vat_amount><str_invoice_date>2026-12-01</str_invoice_date><str_supplier_number>7</str_supplier_number>')", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            cmd.ExecuteNonQuery()
        End Using
        ' The export writes its temp file under the program folder's temp directory, which must
        ' exist first.
        IO.Directory.CreateDirectory(IO.Path.Combine(PROGRAM_FOLDER, "temp"))
        Dim sent As New List(Of String)
        ' /3/archive is not in answers, so the archive request gets 404. The supplier invoice post
        ' returns the company id as its given number.
        Dim answers As New Dictionary(Of String, String) From {{"/3/supplierinvoices", $"{{""SupplierInvoice"":{{""GivenNumber"":""{company}""}}}}"}}
        Dim config = New ExternalSyncConfig With {.ResourceType = 73, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
        ' The supplier invoice row receives the given number as int_documentno. Because that
        ' number is unique, it shows this run's write-back.
        Assert.Equal($"{company}", RunSync(config, answers, sent, $"select int_documentno from supplierinvoice where int_company = {company}"))
        ' The archive was requested, so the failure path was taken.
        Assert.Contains(sent, Function(s) s.StartsWith("GET /3/archive "))
        ' The temp file, named with the company id (here also the given number), must be gone
        ' after the failure.
        Assert.False(IO.File.Exists(IO.Path.Combine(PROGRAM_FOLDER, "temp", $"supplierinvoice_{company}.pdf")))
    End Sub
End Class

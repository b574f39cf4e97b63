Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports Xunit
Imports ZalsaLio.Core.Types.__ExternalSync

''' <summary>
''' The sync loop's legacy handlers for NAV, DeDu and Briljant ASP, each run as the loop runs it (the config in
''' __global__externalSyncConfig, the program's connections open) against a LocalServer standing in for the service.
''' </summary>
Public Class SyncModuleTests
    ''' <summary>
    ''' One shared generator, so tests started in the same run draw different company numbers.
    ''' </summary>
    Shared ReadOnly Rnd As New Random()

    ''' <summary>
    ''' Runs a statement on a fresh connection to the module's dsn and returns the first column of
    ''' the first row. An insert batch that ends in select max(id) therefore returns the new row's
    ''' id.
    ''' </summary>
    Private Shared Function Run(sql As String) As Object
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand(sql, connection)
            connection.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Flattens a result to text: each row's columns are joined by spaces and the rows by ", ".
    ''' Values use the invariant culture, and a database null becomes an empty string, which is why
    ''' null columns appear as doubled or trailing spaces in the expected strings.
    ''' </summary>
    Private Shared Function Rows(sql As String) As String
        Dim lines As New List(Of String)
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand(sql, connection)
            connection.Open()
            Using r = cmd.ExecuteReader()
                While r.Read()
                    lines.Add(String.Join(" ", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i), System.Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return String.Join(", ", lines)
    End Function

    ''' <summary>A Briljant ASP web service that asks for Basic credentials, then answers every GetData with the table;
    ''' each request's body goes to seen.</summary>
    Private Shared Function BriljantServer(table As DataTable, Optional seen As Action(Of String) = Nothing) As LocalServer
        ' A request without an Authorization header gets a 401 with a Basic challenge and no data;
        ' only requests that carry credentials reach the table.
        Return New LocalServer(Sub(c)
                                   If c.Request.Headers("Authorization") Is Nothing Then
                                       c.Response.AddHeader("WWW-Authenticate", "Basic realm=""b""")
                                       LocalServer.Reply(c, 401, "")
                                       Return
                                   End If
                                   ' seen runs before the table is serialized, so a callback can
                                   ' refill the table from the request it has just been shown.
                                   Dim body = LocalServer.Body(c)
                                   If seen IsNot Nothing Then seen(body)
                                   Dim result As New StringWriter()
                                   ' The table is serialized under a GetDataResult root in the
                                   ' service's namespace.
                                   Call New XmlSerializer(GetType(DataTable), New XmlRootAttribute("GetDataResult") With {.Namespace = "Briljant"}).Serialize(result, table)
                                   c.Response.ContentType = "text/xml; charset=utf-8"
                                   ' Root.ToString() drops the XML declaration the serializer
                                   ' wrote, so the table can sit inside the SOAP body.
                                   LocalServer.Reply(c, 200, "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><GetDataResponse xmlns=""Briljant"">" &
                                       XDocument.Parse(result.ToString()).Root.ToString() & "</GetDataResponse></s:Body></s:Envelope>")
                               End Sub)
    End Function

    ''' <summary>The handlers look their company up in a list of companies with queued rows that is kept for two
    ''' seconds; after the wait it holds the rows a test queued.</summary>
    Private Shared Sub Start(cfg As ExternalSyncConfig)
        ' 2.1 seconds is just past the list's two-second keep, so a list built during an earlier
        ' test is no longer the one used.
        Threading.Thread.Sleep(2100)
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If dsn Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        ' Both program connections are opened anew for each test, and the handlers are then called
        ' directly.
        conn2 = New SqlConnection(dsn) : conn2.Open()
        conn3 = New SqlConnection(dsn) : conn3.Open()
        __global__externalSyncConfig = cfg
        ' The handler's int_status field takes the config's Status.
        MelroroSyncHandler.int_status = cfg.Status
    End Sub

    <Fact>
    Public Sub DeDu_CreatesTheTaskOfANewWorkOrderThenPostsItsStatusComment()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim calls As New List(Of String)
        ' Calls are logged under a lock because requests are handled on the server's own thread.
        ' Each answer carries an ID header, T plus the company, which the test later expects as
        ' the work order's reference.
        Using server As New LocalServer(Sub(c)
                                            SyncLock calls : calls.Add(c.Request.RawUrl & " " & LocalServer.Body(c)) : End SyncLock
                                            c.Response.AddHeader("ID", "T-" & company)
                                            LocalServer.Reply(c, 200, "")
                                        End Sub)
            ' Parameter4 77 matches the project's int_custom3, and Parameter6 12 is expected as
            ' the task's profession id. Parameter3 is the API base that CreateTask and UpdateTask
            ' follow.
            Start(New ExternalSyncConfig With {.ResourceType = 170, .Company = company, .Status = 1, .Parameter1 = "u", .Parameter2 = "p",
                  .Parameter3 = server.Url & "api", .Parameter4 = "77", .Parameter5 = "1", .Parameter6 = "12"})
            ' str_customtext1 holds two comma-separated parts; the second, 5562223333, is expected
            ' as the task's destination id.
            Run($"insert into project (int_company, int_project0, int_project1, int_project2, int_custom3, str_customtext1) values ({company}, 500, 1, 0, 77, 'X,5562223333')")
            ' The description carries a raw "&", which must arrive in the task XML as plain text.
            Run($"insert into workorder (int_company, int_project0, int_project1, int_project2, str_description, int_status) values ({company}, 500, 1, 0, 'Läcka & fukt', 6)")
            Dim wo = Run($"select id from workorder where int_company = {company}")
            ' str_data holds the work order's values as they are, so its text may carry "&" and "<".
            Dim queue = Function(taskNo As Integer, before As Integer, after As Integer) Run("insert into external_sync (int_company, int_objecttype, int_task, time_created, str_data) values " &
                $"({company}, 7, {taskNo}, getdate(), '<id>{wo}</id><int_status_previous>{before}</int_status_previous><int_status>{after}</int_status><str_comment>Ring <före> & efter <3</str_comment><int_project0>500</int_project0><int_project1>1</int_project1><int_project2>0</int_project2>'); select max(id) from external_sync")
            ' Task 0 with status 6 to 6 is the new work order, and its run must send CreateTask.
            Dim created = queue(0, 6, 6)
            DeDuIntegration.SyncHandlerDeDu(__global__externalSyncConfig)
            ' Task 1 changes status from 6 to 0. Its run must send UpdateTask with the fixed
            ' comment "Order mottagen!" rather than the queued comment.
            Dim updated = queue(1, 6, 0)
            DeDuIntegration.SyncHandlerDeDu(__global__externalSyncConfig)

            ' Exactly two calls, so neither run posts a row a second time.
            Assert.Equal(2, calls.Count)
            Assert.StartsWith("/api/CreateTask ", calls(0))
            ' The request body starts after the first space, behind the path.
            Dim task = XDocument.Parse(calls(0).Substring(calls(0).IndexOf(" "c) + 1)).Root
            Assert.Equal({"Läcka & fukt", "12", "5562223333"}, {task.Element("Description").Value, task.Element("Profession").Element("Id").Value, task.Element("Structure").Element("DestinationId").Value})
            ' The reference taken from the ID header and the external system name are both written
            ' back onto the work order.
            Assert.Equal($"T-{company} DeDu", CStr(Run($"select str_external_reference + ' ' + str_external_system from workorder where id = {wo}")))
            Assert.StartsWith("/api/UpdateTask ", calls(1))
            task = XDocument.Parse(calls(1).Substring(calls(1).IndexOf(" "c) + 1)).Root
            Assert.Equal({$"T-{company}", "Order mottagen!"}, {task.Element("OrderNumber").Value, task.Element("Comment").Value})
            ' Both queue rows must end up completed with no error.
            Assert.Equal(2, CInt(Run($"select count(*) from external_sync where id in ({created}, {updated}) and time_completed is not null and str_error is null")))
        End Using
    End Sub

    <Fact>
    Public Sub Nav_ImportsTheChangedCustomersOfTheFeed()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim urls As New List(Of String)
        ' Two entries: N1 has an empty Blocked and a registration number, while N2 is blocked with
        ' "Invoice" and has no registration number.
        Dim feed = "<feed xmlns='http://www.w3.org/2005/Atom' xmlns:d='http://schemas.microsoft.com/ado/2007/08/dataservices' xmlns:m='http://schemas.microsoft.com/ado/2007/08/dataservices/metadata'>" &
            "<id>c</id><title>CustomerList</title><updated>2026-12-01</updated><link href='CustomerList'/>" &
            "<entry><content><m:properties><d:No>N1</d:No><d:Name>Ett AB</d:Name><d:Registration_No>556100-0001</d:Registration_No><d:Blocked></d:Blocked></m:properties></content></entry>" &
            "<entry><content><m:properties><d:No>N2</d:No><d:Name>Två AB</d:Name><d:Blocked>Invoice</d:Blocked></m:properties></content></entry></feed>"
        ' The URL is decoded before it is logged, so the filter can be compared as readable text.
        Using server As New LocalServer(Sub(c)
                                            SyncLock urls : urls.Add(HttpUtility.UrlDecode(c.Request.RawUrl)) : End SyncLock
                                            LocalServer.Reply(c, 200, feed)
                                        End Sub)
            ' Parameter1 is the OData base and Parameter2 and Parameter3 are the credentials; Sync
            ' is the date the filter is built from.
            Start(New ExternalSyncConfig With {.ResourceType = 177, .Company = company, .Status = 1, .Sync = New DateTime(2026, 12, 10),
                  .Parameter1 = server.Url & "OData", .Parameter2 = "D/u", .Parameter3 = "p"})
            NavIntegration.SyncHandlerNav(Nothing)
        End Using

        ' Exactly one request is expected. Its lower bound is the day before the config's Sync
        ' date and its upper bound is tomorrow, both written as yyyy-MM-dd.
        Assert.Equal($"/OData/CustomerList?$filter=Last_Date_Modified gt DateTime'2026-12-09' and Last_Date_Modified lt DateTime'{Date.Now.AddDays(1):yyyy-MM-dd}'", urls.Single())
        ' An empty Blocked gives int_inactive 0 and "Invoice" gives 1. N2's missing registration
        ' number is stored as null, which shows as the double space.
        Assert.Equal("N1 Ett AB 556100-0001 0, N2 Två AB  1", Rows($"select str_no, str_assigner, str_corporateno, int_inactive from imported_customer where int_company = {company} order by str_no"))
    End Sub

    <Fact>
    Public Sub Nav_ExportPostsTheQueuedCustomerAndKeepsTheNumberNavGaveIt()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim posted As String = Nothing
        Dim ws As XNamespace = "urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav"
        Using server As New LocalServer(Sub(c)
                                            ' Pulls out the customer XML that the handler posted
                                            ' as text inside txtXml.
                                            posted = XDocument.Parse(LocalServer.Body(c)).Descendants(ws + "txtXml").Single().Value
                                            ' return_value holds the response XML as escaped text.
                                            ' TransactionStatus TRUE with "CREATED 4711" is a
                                            ' success that carries the new number.
                                            LocalServer.Reply(c, 200, New XElement(XName.Get("Envelope", "http://schemas.xmlsoap.org/soap/envelope/"), New XElement(ws + "PostCustomerXml_Result", New XElement(ws + "return_value",
                                                "<PostCustomerResponse><TransactionStatus>TRUE</TransactionStatus><Messages><Message>CREATED 4711</Message></Messages></PostCustomerResponse>"))).ToString())
                                        End Sub)
            Start(New ExternalSyncConfig With {.ResourceType = 189, .Company = company, .Status = 1, .Parameter1 = server.Url & "ws", .Parameter2 = "D/u", .Parameter3 = "p", .Parameter4 = "1"})
            ' The queued customer row, with object type 0, task 0 and write-back id 1.
            Dim queued = Run("insert into external_sync (int_company, int_objecttype, int_task, int_writebackid, time_created, str_data) values " &
                $"({company}, 0, 0, 1, getdate(), '<str_no>N9</str_no><int_company>{company}</int_company><str_corporateno>5561000003</str_corporateno><str_assigner>Nio AB</str_assigner>'); select max(id) from external_sync")
            NavIntegration.SyncHandlerNav(Nothing)

            ' Only the No and Name children of the single Customer element are compared.
            Assert.Equal({"N9", "Nio AB"}, XDocument.Parse(posted).Descendants("Customer").Single().Elements().Where(Function(e) e.Name = "No" Or e.Name = "Name").Select(Function(e) e.Value))
            ' The number after CREATED must be stored in str_updateid, and the row must be
            ' completed.
            Assert.Equal("4711", CStr(Run($"select str_updateid from external_sync where id = {queued} and time_completed is not null")))
        End Using
    End Sub

    <Fact>
    Public Sub Nav_ATimeReportMovedToAnotherProjectIsNotPostedThereWhenNavRefusesTheMinusPost()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim posts As New List(Of String)
        Dim ws As XNamespace = "urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav"
        Using server As New LocalServer(Sub(c)
                                            ' Records only the local name of the first element in
                                            ' the SOAP Body, which identifies the operation that
                                            ' was called.
                                            SyncLock posts : posts.Add(XDocument.Parse(LocalServer.Body(c)).Descendants().First(Function(e) e.Name.LocalName = "Body").Elements().First().Name.LocalName) : End SyncLock
                                            ' Every post is answered with TransactionStatus FALSE
                                            ' and a message, so each one is refused.
                                            LocalServer.Reply(c, 200, New XElement(XName.Get("Envelope", "http://schemas.xmlsoap.org/soap/envelope/"), New XElement(ws + "PostProjectJournalLineXml_Result", New XElement(ws + "return_value",
                                                "<ProjectJournalLineAnswer><TransactionStatus>FALSE</TransactionStatus><Messages><Message>Perioden är stängd</Message></Messages></ProjectJournalLineAnswer>"))).ToString())
                                        End Sub)
            Start(New ExternalSyncConfig With {.ResourceType = 189, .Company = company, .Status = 1, .Parameter1 = server.Url & "ws", .Parameter2 = "D/u", .Parameter3 = "p", .Parameter4 = "1"})
            ' Object type 8, task 1: a time report moved from project 100 to 200 with its status
            ' left at 1, carrying one row of 2 units at buy price 300 and price 500.
            Dim queued = Run("insert into external_sync (int_company, int_objecttype, int_task, int_writebackid, time_created, str_data) values " &
                $"({company}, 8, 1, 5, getdate(), '<id>5</id><int_status>1</int_status><int_status_previous>1</int_status_previous><str_project>200</str_project><str_project_previous>100</str_project_previous>" &
                "<int_salesman>3</int_salesman><int_office>1</int_office><str_description>Montage</str_description>" &
                "<row><dec_quantity>2</dec_quantity><int_nocost>0</int_nocost><int_exclude>0</int_exclude><dec_pricebuy>300</dec_pricebuy><dec_price>500</dec_price><str_article_no>TID</str_article_no></row>'); select max(id) from external_sync")
            NavIntegration.SyncHandlerNav(Nothing)

            ' Only the refused minus post was sent; the row keeps the error and waits for its next try.
            Assert.Equal({"PostProjectJournalLineXml"}, posts)
            ' time_completed stays null, and str_error holds the service's message.
            Assert.Equal(1, CInt(Run($"select count(*) from external_sync where id = {queued} and time_completed is null and str_error like '%Perioden är stängd%'")))
        End Using
    End Sub

    <Fact>
    Public Sub BriljantAsp_ImportsThePaymentsOfPaidSupplierInvoices()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim sql As String = Nothing
        Dim table As New DataTable("t")
        For Each column In {"fnr", "bel", "rest", "hdat"}
            ' hdat is text; the other payment columns are integers.
            table.Columns.Add(column, If(column = "hdat", GetType(String), GetType(Integer)))
        Next
        ' 2002 still has 300 left and no date, while 2001 is fully paid and has its date as
        ' yyyyMMdd text.
        table.Rows.Add(2002, 300, 300, "")
        table.Rows.Add(2001, 400, 0, "20261210")
        Dim briljant As XNamespace = "Briljant"
        ' The callback keeps the SQL text the handler sent in strSQL.
        Using server = BriljantServer(table, Sub(body) sql = XDocument.Parse(body).Descendants(briljant + "strSQL").Single().Value)
            ' For type 241, Parameter2 is the service URL and Parameter3 and Parameter4 are the
            ' credentials.
            Start(New ExternalSyncConfig With {.ResourceType = 241, .Company = company, .Status = 1, .Parameter2 = server.Url & "b.asmx", .Parameter3 = "u", .Parameter4 = "p", .Parameter5 = "7"})
            MelroroBriljantASP.syncHandlerBriljantASP()
        End Using

        ' The query asks for the whole joined table unfiltered, so skipping unpaid rows is left to
        ' the handler.
        Assert.Equal("select * from rlf left join rle on rlf.lnr = rle.lnr", sql)
        ' An unpaid invoice (rest left, no payment date) gives no payment and doesn't stop the paid one.
        Assert.Equal("2001 400.00 2026-12-10", Rows($"select int_documentno, dec_sum, time_payment_date from imported_supplierinvoice_payment where int_company = {company}"))
    End Sub

    <Fact>
    Public Sub BriljantAsp_ArticleImportKeepsOneArticleForALongNumberAndPassesOverARowWithoutFritt3()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim table As New DataTable("t")
        For Each column In {"anr", "namn", "enh", "fritt3"}
            table.Columns.Add(column, GetType(String))
        Next
        table.Rows.Add("77", "Utan märkning", "st", Nothing)
        ' Row "77" has no fritt3. The other number is 5, then the company padded to 10 digits,
        ' then 123456: 17 characters in all, with fritt3 "X" matching Parameter2.
        table.Rows.Add($"5{company:D10}123456", "Rör 22 mm", "st", "X")
        Using server = BriljantServer(table)
            ' For type 231, the URL is in Parameter3 and the credentials are in Parameter4 and
            ' Parameter5.
            Start(New ExternalSyncConfig With {.ResourceType = 231, .Company = company, .Status = 1, .Parameter2 = "X", .Parameter3 = server.Url & "b.asmx", .Parameter4 = "u", .Parameter5 = "p", .Parameter6 = "7"})
            MelroroBriljantASP.syncHandlerBriljantASP()
            ' The second run over the same data must find the first run's article instead of
            ' adding another one.
            MelroroBriljantASP.syncHandlerBriljantASP()
        End Using

        ' Briljant's number is longer than the 16 characters an article is matched by; the second run finds the first run's article.
        Assert.Equal($"{company:D10}123456 Rör 22 mm 5{company:D10}123456", Rows($"select a.str_no, a.str_name, l.str_imported_articleno from article a join article_imported_link l on l.int_article = a.id where a.str_no like '%{company:D10}%' or l.int_company = {company}"))
    End Sub

    <Fact>
    Public Sub BriljantAsp_ImportedArticleResyncUpdatesTheRowKeptByNoDeleteInsteadOfWritingItAgain()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim table As New DataTable("t")
        table.Columns.Add("anr", GetType(String))
        table.Columns.Add("namn", GetType(String))
        table.Columns.Add("inpris", GetType(Decimal))
        table.Rows.Add("101", "Rör 22 mm", 12.5D)
        table.Rows.Add("102", "Koppling", 5D)
        Using server = BriljantServer(table)
            ' Status is 2 for this run, and Start copies it into the handler's int_status.
            Start(New ExternalSyncConfig With {.ResourceType = 224, .Company = company, .Status = 2, .Parameter2 = server.Url & "b.asmx", .Parameter3 = "u", .Parameter4 = "p", .Parameter5 = "7"})
            ' Before the run, 101 is flagged int_nodelete and holds old values, while 103 is
            ' unflagged and missing from the service's data.
            Run($"insert into imported_article (str_no, str_name, dec_pricebuy, int_company, int_nodelete) values ('101', 'Rör', 10, {company}, 1), ('103', 'Utgått', 1, {company}, null)")
            MelroroBriljantASP.syncHandlerBriljantASP()
        End Using

        ' The resync clears the unflagged row; the row kept by int_nodelete takes Briljant's values, once.
        Assert.Equal("101 Rör 22 mm 12.50 1, 102 Koppling 5.00 ", Rows($"select str_no, str_name, dec_pricebuy, int_nodelete from imported_article where int_company = {company} order by str_no, id"))
    End Sub

    <Fact>
    Public Sub BriljantAsp_ImportsThePaymentsOfSettledInvoicesAlsoWithoutAPaymentDate()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim table As New DataTable("t")
        For Each column In {"documentno", "invxmoms", "invrest", "timepaid"}
            table.Columns.Add(column, If(column = "timepaid", GetType(String), GetType(Integer)))
        Next
        ' Both invoices have nothing left to pay; 3002 has an empty payment date.
        table.Rows.Add(3002, 300, 0, "")
        table.Rows.Add(3001, 400, 0, "20261210")
        Using server = BriljantServer(table)
            ' Type 240 uses the same parameter layout as the supplier-payment run.
            Start(New ExternalSyncConfig With {.ResourceType = 240, .Company = company, .Status = 1, .Parameter2 = server.Url & "b.asmx", .Parameter3 = "u", .Parameter4 = "p", .Parameter5 = "7"})
            MelroroBriljantASP.syncHandlerBriljantASP()
        End Using

        ' A settled invoice without a payment date is stored without one and doesn't stop the next.
        Assert.Equal("3001 400.00 2026-12-10, 3002 300.00 ", Rows($"select int_documentno, dec_sum, time_payment_date from imported_invoice_payment where int_company = {company} order by int_documentno"))
    End Sub

    <Fact>
    Public Sub BriljantAsp_PriceImportAlsoGivesTheDefaultPriceListOne()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim table As New DataTable("t")
        Dim briljant As XNamespace = "Briljant"
        ' The server runs each query on a database of its own that holds the articles and the price-list prices.
        Dim briljantDb = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL").Replace("melroro_test", $"briljant{company}")
        ' far gives each article's list-1 price, and fpl holds a list-2 price for 101 only.
        Using connection As New SqlConnection(briljantDb), cmd As New SqlCommand("create table far (anr int, pris1 decimal(18,2)); create table fpl (anr int, plnr int, pris decimal(18,2)); " &
                "insert into far values (101, 10.50), (102, 20); insert into fpl values (101, 2, 9.50)", connection)
            connection.Open() : cmd.ExecuteNonQuery()
        End Using
        Using server = BriljantServer(table, Sub(body)
                                                 ' Reset clears both columns and rows, so the table
                                                 ' takes whatever shape the handler's query returns.
                                                 table.Reset()
                                                 ' The posted strSQL runs against the separate
                                                 ' database, and its result is what the server then
                                                 ' serializes back.
                                                 Using adapter As New SqlDataAdapter(XDocument.Parse(body).Descendants(briljant + "strSQL").Single().Value, briljantDb)
                                                     adapter.Fill(table)
                                                 End Using
                                             End Sub)
            Start(New ExternalSyncConfig With {.ResourceType = 227, .Company = company, .Status = 1, .Parameter2 = server.Url & "b.asmx", .Parameter3 = "u", .Parameter4 = "p", .Parameter5 = "7"})
            MelroroBriljantASP.syncHandlerBriljantASP()
        End Using

        ' List 1 is the articles' own price (pris1); the other lists take their own price where they have one.
        Assert.Equal("1 101 10.50, 1 102 20.00, 2 101 9.50, 2 102 20.00", Rows($"select str_pricelist, str_no, dec_price from imported_price where int_company = {company} order by str_pricelist, str_no"))
    End Sub

    <Fact>
    Public Sub Jalnevex_ExportOfASupplierInvoiceKeepsItsDocumentNumber()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim folder = Path.Combine(Path.GetTempPath(), "jalnevex" & company)
        Directory.CreateDirectory(folder)
        ' Parameter1 is the folder the export file is expected in.
        Start(New ExternalSyncConfig With {.ResourceType = 112, .Company = company, .Status = 1, .Parameter1 = folder})
        ' The invoice has status 3 and document number 4711.
        Run($"insert into supplierinvoice (int_company, int_status, int_documentno) values ({company}, 3, 4711)")
        ' The queue row points at that invoice through int_writebackid, found as the company's
        ' highest supplierinvoice id.
        Run($"insert into external_sync (int_company, int_objecttype, int_task, time_created, int_writebackid, str_data) values ({company}, 3, 1, getdate(), " &
            $"(select max(id) from supplierinvoice where int_company = {company}), '<int_status>3</int_status><str_invoice_number>F1</str_invoice_number>')")
        RekylJalnevex.syncHandlerJalnevex()
        ' Exactly one file matching supplierinvoice.*.xml must be written to the folder.
        Assert.Single(Directory.GetFiles(folder, "supplierinvoice.*.xml"))
        ' The export must leave the document number at 4711.
        Assert.Equal("4711", Rows($"select int_documentno from supplierinvoice where int_company = {company}"))
    End Sub

    ''' <summary>An Onninen article with a discount line of its own and one for its discount group gets its own.</summary>
    <Fact>
    Public Sub PriceImport_OnninenArticleDiscountWinsOverItsGroupDiscount()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"onninen{company}")).FullName
        ' Each price line is number;name;unit;price;group. Both articles cost 100 and belong to
        ' group G1.
        File.WriteAllLines(Path.Combine(folder, "price.csv"), {$"O{company};Kabel;m;100;G1;", $"Q{company};Kabel;m;100;G1;"})
        ' After the header, one line gives group G1 a 10 % discount and one gives article O a 30 %
        ' discount.
        File.WriteAllLines(Path.Combine(folder, "discount.csv"), {"Artikel;Grupp;Rabatt", ";G1;10", $"O{company};;30"})
        ' Parameter4, the supplier name, carries the company number just as the article numbers
        ' do.
        Start(New ExternalSyncConfig With {.ResourceType = 172, .Company = company, .Status = 1, .Parameter1 = Path.Combine(folder, "price.csv"),
              .Parameter2 = Path.Combine(folder, "discount.csv"), .Parameter4 = $"Onninen {company}"})
        RekylPriceImport.syncHandlerPriceImport()
        ' The folder is removed before the checks; the prices are read back from the database.
        Directory.Delete(folder, True)

        ' O: 100 less its own 30 % is 70, without the group's 10 % applied as well. Q has only the
        ' group line: 100 less 10 % is 90.
        Assert.Equal($"O{company} 70.00, Q{company} 90.00", Rows($"select str_no, dec_pricebuy from article where str_no in ('O{company}', 'Q{company}') order by str_no"))
    End Sub

    ''' <summary>A Lundagrossisten price file in EIO format (81-character records after a header line) is read as EIO.</summary>
    <Fact>
    Public Sub PriceImport_LundagrossistenReadsAnEioPriceFile()
        Dim company = Rnd.Next(100000, Integer.MaxValue)
        Dim priceFile = Path.Combine(Path.GetTempPath(), $"lunda{company}.txt")
        ' The record is number 8, name 30, group 4, unit 3, 6 blanks, price 8, 8 blanks and a
        ' 14-wide code: 81 characters in all. The price 00001250 is expected to be read as 12.50.
        File.WriteAllLines(priceFile, {"EIO PRISFIL", "5712301".PadRight(8) & "Kabel EKK".PadRight(30) & "K1".PadRight(4) & "M".PadRight(3) & Space(6) & "00001250" & Space(8) & "7312345000011".PadRight(14)})
        ' Parameter2 is the prefix put in front of each article number, and Parameter3 is the
        ' supplier name.
        Start(New ExternalSyncConfig With {.ResourceType = 176, .Company = company, .Status = 1, .Parameter1 = priceFile, .Parameter2 = $"L{company}-", .Parameter3 = $"Lundagrossisten {company}"})
        RekylPriceImport.syncHandlerPriceImport()
        File.Delete(priceFile)

        ' The prefixed number L plus company, a dash and 5712301 must carry both sale and buy
        ' price 12.50.
        Assert.Equal($"L{company}-5712301 Kabel EKK 12.50 12.50", Rows($"select str_no, str_name, dec_price, dec_pricebuy from article where str_no like 'L{company}-%'"))
    End Sub
End Class

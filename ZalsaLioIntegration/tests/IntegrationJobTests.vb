Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Xunit
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.Integration
Imports ZalsaLio.Integration.DeDu.Actions
Imports ZalsaLio.Integration.DeDu.Models
Imports ZalsaLio.Integration.Dynamics.Nav.Actions
Imports ZalsaLio.Integration.Dynamics.Nav.Actions.Endpoints
Imports ZalsaLio.Integration.Ftp.Models
Imports ZalsaLio.Integration.Price.Eio
Imports ZalsaLio.Integration.Price.Solar
Imports ZalsaLio.Integration.SupplierInvoice
Imports ZalsaLio.Integration.SupplierInvoice.Actions.MailRejections

''' <summary>The jobs TorraNor runs through ZalsaLioIntegration, each through ZalsaLioIntegration's own code.</summary>
Public Class IntegrationJobTests
    ''' <summary>
    ''' No-op log delegate, passed wherever the code under test takes a logging callback.
    ''' </summary>
    Private Shared Sub Ignore(s As String)
    End Sub

    <Fact>
    Public Sub NavImporter_GetResources_AsksForOnePageAndReadsItsEntries_AnEmptyPageGivesNoEntries()
        ' Each request URL is unescaped before it is kept, so the assertions compare readable
        ' query text.
        Dim urls As New List(Of String)
        Dim page = "<feed xmlns='http://www.w3.org/2005/Atom' xmlns:d='http://schemas.microsoft.com/ado/2007/08/dataservices' xmlns:m='http://schemas.microsoft.com/ado/2007/08/dataservices/metadata'>" &
            "<id>r</id><title>ResourceList</title><updated>2024-01-01</updated><link href='ResourceList'/>{0}</feed>"
        Dim entries = "<entry><content><m:properties><d:No>R1</d:No><d:Name>Anna</d:Name></m:properties></content></entry>" &
            "<entry><content><m:properties><d:No>R2</d:No></m:properties></content></entry>"
        Using server As New LocalServer(Sub(c)
                                            urls.Add(Uri.UnescapeDataString(c.Request.RawUrl))
                                            ' Only the first request gets the two entries; every
                                            ' later request gets an empty feed, which the second
                                            ' GetResources call relies on.
                                            LocalServer.Reply(c, 200, String.Format(page, If(urls.Count = 1, entries, "")))
                                        End Sub)
            Dim importer As New NavImporter(AddressOf Ignore) With {.BaseUrl = server.Url & "OData"}
            Dim feed = importer.GetResources(New NavResource(), New PaginationInfo With {.Top = 2, .Skip = 4, .Filters = "No gt 'R0'"}).Result
            ' The query options follow the resource list name in the order top, skip, filter,
            ' taken from PaginationInfo's Top, Skip and Filters.
            Assert.Equal("/OData/ResourceList?$top=2&$skip=4&$filter=No gt 'R0'", urls(0))
            Assert.Equal({"R1", "R2"}, feed.Entries.Select(Function(e) e("No")))
            Assert.Equal("Anna", feed.Entries(0)("Name"))
            ' The second entry has no Name element, and reading that field gives Nothing rather
            ' than an empty string.
            Assert.Null(feed.Entries(1)("Name"))
            Assert.Empty(importer.GetResources(New NavResource(), New PaginationInfo With {.Top = 2, .Skip = 6}).Result.Entries)
        End Using
    End Sub

    <Fact>
    Public Sub NavExport_MakeRequest_PostsTheXmlAsTextOfTheSoapOperation_AnErrorStatusThrows()
        ' The handler records the SOAPAction header and the raw body; a URL ending in fail gets
        ' status 500, any other gets 200.
        Dim action As String = Nothing, body As String = Nothing
        Using server As New LocalServer(Sub(c)
                                            action = c.Request.Headers("SOAPAction")
                                            body = LocalServer.Body(c)
                                            LocalServer.Reply(c, If(c.Request.RawUrl.EndsWith("fail"), 500, 200), "<ok/>")
                                        End Sub)
            Dim export As New Export(AddressOf Ignore) With {.UserName = "u", .Password = "p"}
            ' The input has a utf-16 declaration, line breaks, a tab, spacing between elements, an
            ' escaped ampersand and non-ASCII letters.
            Dim xml = "<?xml version=""1.0"" encoding=""utf-16""?>" & vbCrLf & "<c>" & vbCrLf & vbTab & "<n>Försäkring &amp; Co</n> </c>"
            Assert.Equal("<ok/>", export.MakeRequest(server.Url & "Codeunit", xml, "PostCustomerXml"))
            ' SOAPAction is the codeunit namespace, a colon, then the operation name given to
            ' MakeRequest.
            Assert.Equal("urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostCustomerXml", action)
            Dim ws As XNamespace = "urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav"
            ' txtXml's Value is the unescaped text, so the document travels as text inside the
            ' SOAP element, re-declared as utf-8 with the whitespace between elements removed and
            ' the escape and letters kept.
            Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?><c><n>Försäkring &amp; Co</n></c>",
                         XDocument.Parse(body).Descendants(ws + "PostCustomerXml").Elements(ws + "txtXml").Single().Value)
            ' A 500 reply makes MakeRequest throw instead of returning the body.
            Assert.ThrowsAny(Of Exception)(Function() export.MakeRequest(server.Url & "fail", xml, "PostCustomerXml"))
        End Using
    End Sub

    <Fact>
    Public Sub FtpConfigurations_TakeFoldersHostAndPostProcessingFromTheSyncConfig()
        ' Parameter1 is the local folder, Parameter2 the remote folder (empty here), Parameter3
        ' the host, Parameter6 the file pattern, Parameter9 the post-process choice and
        ' Parameter10 the move target.
        Dim cfg As New ExternalSyncConfig With {.Parameter1 = "out", .Parameter2 = "", .Parameter3 = "ftp://h", .Parameter6 = "*.csv", .Parameter9 = "1", .Parameter10 = "done"}
        Dim export As New ExportConfiguration(cfg)
        Assert.Equal("ftp://h", export.ToUrl)
        Assert.Equal(RemoteFilePostProcessAction.Move, export.LocalPostProcessAction)
        Assert.Equal(RemoteFilePostProcessAction.Move, New ImportConfiguration(cfg).RemotePostProcessAction)
        ' Parameter9 "2" gives Delete on export, where only "1" means Move, but Nothing on import,
        ' so the two classes read the value differently.
        cfg.Parameter2 = "in" : cfg.Parameter9 = "2"
        export = New ExportConfiguration(cfg)
        Assert.Equal("ftp://h/in", export.ToUrl)
        Assert.Equal(RemoteFilePostProcessAction.Delete, export.LocalPostProcessAction)
        Dim import As New ImportConfiguration(cfg)
        Assert.Equal("ftp://h/out", import.FromUrl)
        Assert.Equal(RemoteFilePostProcessAction.Nothing, import.RemotePostProcessAction)
        Assert.True(import.Validate().Valid)
        ' After Parameter9 is cleared and the host loses its scheme, import selects Delete and
        ' Validate reports the configuration invalid.
        cfg.Parameter9 = "" : cfg.Parameter3 = "h"
        import = New ImportConfiguration(cfg)
        Assert.Equal(RemoteFilePostProcessAction.Delete, import.RemotePostProcessAction)
        Assert.False(import.Validate().Valid)
    End Sub

    <Fact>
    Public Sub EioPriceFile_IsRecognisedAndReadAsArticles_SolarDiscountOfArticleWinsOverItsClass()
        ' An 81-character record: 8 article number, 30 name, 4 discount code, 3 unit, 6 filler, 8
        ' price digits, 8 filler, 13 EAN and 1 space; the digits 00012550 read as 12550 hundredths
        ' give 125.5.
        Dim record = "12345678" & "KABEL EKK 3G1,5".PadRight(30) & "D12 " & "M  " & Space(6) & "00012550" & Space(8) & "7312345678901" & " "
        Dim eio = Path.GetTempFileName(), text = Path.GetTempFileName(), discounts = Path.GetTempFileName()
        ' The header line is not 81 characters long, so IsEioFile skips it and Parse marks it
        ' Header.
        File.WriteAllLines(eio, {"H EIO PRISFIL", record})
        ' A semicolon line that is not 81 characters long, so IsEioFile rejects this file.
        File.WriteAllLines(text, {"Artnr;Namn", "1;Kabel;m;12,50;D12;731"})
        ' After the skipped header, class D12 gets 10 percent and article 12345678 gets 20
        ' percent.
        File.WriteAllLines(discounts, {"Nyckel;Rabatt", "D12;10", "12345678;20"})
        Assert.True(EioParser.IsEioFile(eio))
        Assert.False(EioParser.IsEioFile(text))
        Dim article = New SolarArticle(New EioParser(eio).GetArticleItterator(VendorCode.Solar).Single())
        Assert.Equal({"12345678", "KABEL EKK 3G1,5", "D12", "M", "7312345678901"}, {article.ArtNr, article.Benamning, article.Materialklass, article.Enhet, article.Ean})
        Assert.Equal(125.5, article.Utpris)
        Dim solar = SolarDiscountCalculator.ParseFile(discounts, Nothing)
        ' The article's own match wins: 100 × (1 − 20/100) = 80. An unknown article falls back to
        ' D12 for 90, and with neither key the discount stays 0 and the price stays 100.
        Assert.Equal(80, solar.GetPriceBuy("12345678", "D12", 100), 6)
        Assert.Equal(90, solar.GetPriceBuy("999", "D12", 100), 6)
        Assert.Equal(100, solar.GetPriceBuy("999", "X", 100), 6)
    End Sub

    <Fact>
    Public Sub SupplierInvoiceQr_IsParsedIntoTheInvoiceFields()
        ' The JSON sits inside other text, so QrParser has to find the object within the string;
        ' the date fields arrive as eight digits and are expected back with dashes.
        Dim qr = New SupplierinvoiceService().QrParser(Of SupplierinvoiceQrData)(
            "QR {""uqr"":1,""tp"":2,""nme"":""Lev AB"",""cid"":""556677-8899"",""iref"":""1001"",""idt"":""20240131"",""ddt"":""20240229"",""due"":1250.50,""cur"":""SEK""} end")
        ' Expected mapping: tp 2 to K, nme to supplier name, cid to organisation number, iref to
        ' invoice number, idt and ddt to dates, due to total text with two decimals, cur to
        ' currency.
        Assert.Equal({"K", "Lev AB", "556677-8899", "1001", "2024-01-31", "2024-02-29", "1250.50", "SEK"},
                     {qr.str_type_of_invoice, qr.str_supplier_name, qr.str_organisation_number, qr.str_invoice_number, qr.str_invoice_date, qr.str_due_date, qr.dec_total, qr.str_currency_code})
        ' A Nothing QR string is parsed as empty and gives an empty supplier name, not Nothing.
        Assert.Equal("", New SupplierinvoiceService().QrParser(Of SupplierinvoiceQrData)(Nothing).str_supplier_name)
    End Sub

    <Fact>
    Public Sub SupplierInvoiceFraudScore_CountsEachListedIdentifierFoundInTheInvoiceDigits()
        ' Needs a real SQL Server reached through this environment variable; without it the test
        ' fails outright instead of being skipped.
        Dim dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If dsn Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        Dim org = New Random().Next(10000000, 99999999).ToString(), giro = New Random().Next(1000000, 9999999).ToString()
        Using connection As New SqlConnection(dsn)
            connection.Open()
            ' Of the inserted identifiers, pgiro 12 is too short to count, the telephone does not
            ' occur in the invoice text, and the fax stays NULL and is read as empty.
            Dim cmd As New SqlCommand("insert into supplier_fraud_list (str_supplier_name, str_organisation_number, str_bgiro, str_pgiro, str_telephone) values ('Bedragare AB', @org, @giro, '12', '0701112233')", connection)
            cmd.Parameters.AddWithValue("@org", "55-" & org)
            cmd.Parameters.AddWithValue("@giro", giro.Insert(3, "-"))
            cmd.ExecuteNonQuery()
        End Using
        ' Spaces are removed before matching, so "55 {org}" matches the stored dashed organisation
        ' number, and the giro matches once its dash is stripped, for two points.
        Dim score = New SupplierinvoiceService().CalculateFraudScore($"2024 55 {org} 12 {giro} 99", dsn, New Regex("\D"))
        Assert.Equal(2, score.Val)
        Assert.Equal(2, score.FraudLogList.Count)
        Assert.Equal(0, New SupplierinvoiceService().CalculateFraudScore("2024 12 99", dsn, New Regex("\D")).Val)
    End Sub

    <Fact>
    Public Sub DeDuTaskAsync_PostsTheTaskXmlWithBasicAuthAndHandsBackTheResponse_AnErrorStatusThrows()
        Dim path As String = Nothing, auth As String = Nothing, body As String = Nothing
        Using server As New LocalServer(Sub(c)
                                            path = c.Request.RawUrl : auth = c.Request.Headers("Authorization") : body = LocalServer.Body(c)
                                            c.Response.AddHeader("ID", "77")
                                            LocalServer.Reply(c, If(path.EndsWith("UpdateTask"), 500, 200), "")
                                        End Sub)
            ' Requests.url is shared state, set here so TaskAsync posts to the local server with
            ' the operation name as the path.
            Requests.url = server.Url
            Dim task As New DeDuTask With {.OrderNumber = "W-1", .Description = "Läcka", .TaskPriority = New TaskPriority With {.Id = 2}}
            Dim response = Requests.TaskAsync("CreateTask", task, "u", "p").Result
            Assert.Equal("77", response.Headers.GetValues("ID").Single())
            Assert.Equal("/CreateTask", path)
            Assert.Equal("Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("u:p")), auth)
            Dim xml = XDocument.Parse(body).Root
            ' The task is serialised with its properties as child elements, and TaskPriority is
            ' nested with its Id.
            Assert.Equal({"W-1", "Läcka", "2"}, {xml.Element("OrderNumber").Value, xml.Element("Description").Value, xml.Element("TaskPriority").Element("Id").Value})
            ' Wait wraps the failure in an AggregateException, which ThrowsAny accepts because it
            ' takes any exception type.
            Assert.ThrowsAny(Of Exception)(Sub() Requests.TaskAsync("UpdateTask", task, "u", "p").Wait())
        End Using
    End Sub

    <Fact>
    Public Sub MailAttachments_HandsOverTheMatchingAttachmentsAndZipEntriesInNameOrder()
        Dim zip As New MemoryStream()
        Using z As New Ionic.Zip.ZipFile()
            z.AddEntry("b.pdf", Encoding.ASCII.GetBytes("B"))
            z.AddEntry("b.txt", Encoding.ASCII.GetBytes("T"))
            z.Save(zip)
        End Using
        Dim builder As New MimeKit.BodyBuilder With {.TextBody = "Faktura"}
        builder.Attachments.Add("c.PDF", Encoding.ASCII.GetBytes("C"))
        builder.Attachments.Add("a.txt", Encoding.ASCII.GetBytes("A"))
        builder.Attachments.Add("z.zip", zip.ToArray())
        Dim mail As New MemoryStream()
        Call New MimeKit.MimeMessage With {.Body = builder.ToMessageBody()}.WriteTo(mail)
        Dim got As New List(Of String)
        ' Only names ending in .pdf pass, case-insensitively so c.PDF counts, and zip entries are
        ' searched too; the callback gets the matches in name order with a running index.
        Dim count = New MailAttachmentService().ForEachAttachments(mail.ToArray(), Sub(name, bytes, index) got.Add($"{index}:{name}:{Encoding.ASCII.GetString(bytes)}"), ".pdf")
        Assert.Equal(2, count)
        ' b.pdf from the zip sorts before c.PDF, which gives indexes 0 and 1; both .txt files are
        ' left out.
        Assert.Equal({"0:b.pdf:B", "1:c.PDF:C"}, got)
    End Sub
    ''' <summary>Against the test command's SMTP stand-in on MELRORO_TEST_FILE_HOST, which keeps each mail in MELRORO_TEST_MAIL/delivered
    ''' and checks the login.</summary>
    <Fact>
    Public Sub SmtpMailSender_DeliversTheMailWithItsLogin_AWrongPasswordIsRefused()
        ' A fresh Guid in the subject lets the assertion find exactly this run's delivered mail.
        Dim host = Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST"), subject = "Rejected " & Guid.NewGuid().ToString()
        Call New SmtpMailSender(host, "melroro", "melroro").Send(New MailMessage("system@example.com", "supplier@example.com", subject, "Not accepted"))
        Assert.Single(Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_MAIL"), "delivered")).Where(Function(f) File.ReadAllText(f).Contains(subject)))
        ' The server refuses the wrong password, and the sender surfaces that as SmtpException.
        Assert.Throws(Of SmtpException)(Sub() Call New SmtpMailSender(host, "melroro", "wrong").Send(New MailMessage("system@example.com", "supplier@example.com", subject, "Not accepted")))
    End Sub
    ''' <summary>Over HTTP: the Exporter's own steps are the same (TorraNor's RekylFtp test runs them over FTP).</summary>
    <Fact>
    Public Sub FtpExporter_UploadsTheMatchingFilesAndMovesThemAway()
        Dim from = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()), done = Path.Combine(from, "done")
        Directory.CreateDirectory(from)
        File.WriteAllText(Path.Combine(from, "a.csv"), "A") : File.WriteAllText(Path.Combine(from, "b.txt"), "B")
        Dim got As New List(Of String)
        Using server As New LocalServer(Sub(c)
                                            got.Add(c.Request.RawUrl)
                                            LocalServer.Reply(c, 200, "")
                                        End Sub)
            ' The trailing slash is trimmed from the server URL so that joining it with Parameter2
            ' gives a single slash.
            Dim cfg As New ExternalSyncConfig With {.Parameter1 = from, .Parameter2 = "in", .Parameter3 = server.Url.TrimEnd("/"c), .Parameter4 = "u", .Parameter5 = "p", .Parameter6 = "*.csv", .Parameter9 = "1", .Parameter10 = done}
            Call New Ftp.Actions.Exporter(New ExportConfiguration(cfg), AddressOf Ignore).Export()
        End Using
        ' Only a.csv matches *.csv, and it is sent under its own name into the remote folder in.
        Assert.Equal({"/in/a.csv"}, got)
        ' With Move selected, the uploaded file goes into the Parameter10 folder, and the
        ' unmatched file stays where it was.
        Assert.True(File.Exists(Path.Combine(done, "a.csv")))
        Assert.True(File.Exists(Path.Combine(from, "b.txt")))
    End Sub

    ''' <summary>Type 303 reads both feeds in one run, on the program's sv-SE thread; OData writes decimals with a dot.</summary>
    <Fact>
    Public Sub NavPriceAndRowDiscount_ReadTheFeedsDecimalsUnderTheProgramsSwedishCulture()
        ' The culture is saved and then restored in Finally so that sv-SE, whose decimal separator
        ' is a comma, does not leak into other tests on this thread.
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("sv-SE", False)
        Try
            ' The properties element sits directly under the root with no feed or entry wrapper,
            ' and Feed still yields one entry from it.
            Dim entry = New Dynamics.Nav.Models.Feed(XDocument.Parse("<f xmlns:d='http://schemas.microsoft.com/ado/2007/08/dataservices' xmlns:m='http://schemas.microsoft.com/ado/2007/08/dataservices/metadata'><m:properties>" &
                "<d:Item_No>A1</d:Item_No><d:Code>A1</d:Code><d:Sales_Code>K1</d:Sales_Code><d:Unit_Price>125.50</d:Unit_Price><d:Line_Discount_Percent>12.5</d:Line_Discount_Percent></m:properties></f>")).Entries.Single()
            ' 125.50 written with a dot must come out as 125.5 under sv-SE, so the mappings cannot
            ' parse with the thread culture.
            Assert.Equal(125.5D, New NavPrice().MapToImportedDiscount(1, entry).dec_price.Value)
            Assert.Equal(12.5D, New NavRowDiscount().MapToImportedDiscount(1, entry).dec_discount.Value)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub SupplierInvoiceQr_ACreditInvoiceKeepsItsNegativeAmountsWithoutTheSign()
        Dim qr = New SupplierinvoiceService().QrParser(Of SupplierinvoiceQrData)("{""uqr"":1,""tp"":2,""iref"":""1001"",""due"":-1250.50,""vat"":-250.10}")
        ' The negative due and vat come back without the minus sign and with two decimals.
        Assert.Equal({"K", "1001", "1250.50", "250.10"}, {qr.str_type_of_invoice, qr.str_invoice_number, qr.dec_total, qr.dec_vat_amount})
    End Sub
    ''' <summary>Against the SMTP stand-in, as SmtpMailSender's test: the forward carries the mail's named parts, not its body.</summary>
    <Fact>
    Public Sub ForwardMail_AttachesTheNamedPartsOfTheMail()
        Dim subject = "Faktura " & Guid.NewGuid().ToString()
        ' A raw MIME mail with a plain text body, an attachment part a.pdf and an inline part
        ' b.pdf.
        Dim mail = "From: a@supplier.example" & vbCrLf & "Subject: " & subject & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b""" & vbCrLf & vbCrLf &
            "--b" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Se bilaga." & vbCrLf &
            "--b" & vbCrLf & "Content-Type: application/pdf" & vbCrLf & "Content-Disposition: attachment; filename=""a.pdf""" & vbCrLf & vbCrLf & "A" & vbCrLf &
            "--b" & vbCrLf & "Content-Type: application/pdf" & vbCrLf & "Content-Disposition: inline; filename=""b.pdf""" & vbCrLf & vbCrLf & "B" & vbCrLf & "--b--" & vbCrLf
        Dim sender As New SmtpMailSender(Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST"), "melroro", "melroro")
        ' The error callback rethrows, so any forwarding failure fails the test instead of being
        ' swallowed.
        Call New ForwardMailService(sender, "system@example.com", Sub(ex, m) Throw ex).ForwardEmail("ekonomi@example.com", Encoding.ASCII.GetBytes(mail))
        Dim sent = MimeKit.MimeMessage.Load(Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_MAIL"), "delivered")).Single(Function(f) File.ReadAllText(f).Contains(subject)))
        ' Both named parts arrive as attachments, the inline one included, and the text body is
        ' not among them.
        Assert.Equal({"a.pdf", "b.pdf"}, sent.Attachments.OfType(Of MimeKit.MimePart).Select(Function(a) a.FileName))
    End Sub
End Class

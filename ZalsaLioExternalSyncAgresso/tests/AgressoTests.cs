/*
 * End-to-end tests of the ERP sync part against a real SQL Server database and, where the ERP is
 * needed, a local HTTP server that answers SOAP calls with canned XML. Each test draws a random
 * company number, so its queries filter down to rows it created. It then saves a job config of a
 * numbered type, runs SyncHandler on it, and checks the stored config, the tables it wrote, or the
 * files left in a fresh temp folder. View supplies the canned QueryEngine and DocArchive answers,
 * and Agresso records each request body so a test can inspect what the part sent.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.Text;
using System.Xml.Linq;
using Melroro.Tests;
using Xunit;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Agresso.Tests
{
    public class AgressoTests
    {
        /// <summary>
        /// Read once per test run; it may be null, and Db only complains when it is first used.
        /// </summary>
        static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");
        /// <summary>
        /// The throw sits inside the call, so every test fails with this message when the variable
        /// is unset. Run calls Db before SyncHandler.Run, so a null Dsn never reaches the handler.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(Dsn ?? throw new Exception("MELRORO_TEST_SQL is not set"));
        static readonly Random Rnd = new Random();

        /// <summary>Saves a config of the given job type for a new company, runs the part's SyncHandler on it and returns it as stored.</summary>
        static ExternalSyncConfig Run(int type, int company, Action<ExternalSyncConfig> set)
        {
            // The config gets its company and job type here, and set fills in the str_parameterN
            // values before the row is saved.
            var c = new ExternalSyncConfig { int_company = company, int_resourcetype = type };
            set(c);
            // SaveChanges assigns c.id, which the reload below needs.
            using (var db = Db()) { db.ExternalSyncConfigs.Add(c); db.SaveChanges(); }
            SyncHandler.Run(Dsn, c);
            // A new context reads the row back from the database, so assertions see what
            // SyncHandler stored (time_sync, str_syncerror), not the object passed in.
            using (var db = Db()) return db.ExternalSyncConfigs.Single(x => x.id == c.id);
        }

        /// <summary>
        /// Puts one pending row in the queue that export jobs read. The tests use object type 7 for
        /// workorders, 8 for time reports and 2 for invoices.
        /// </summary>
        static ZalsaLio.EntityFramework.ExternalSync Queue(int company, int objectType, string data, string writeBackId = null)
        {
            // Zero attempts and zero noretry make the row look fresh.
            var s = new ZalsaLio.EntityFramework.ExternalSync { int_company = company, int_objecttype = objectType, str_data = data, WriteBackId = writeBackId, int_attempts = 0, int_noretry = 0, time_created = DateTime.Now };
            using (var db = Db()) { db.ExternalSyncs.Add(s); db.SaveChanges(); }
            // The returned entity carries the id set by SaveChanges, so a test can find the same
            // row again later.
            return s;
        }

        /// <summary>Stands in for the ERP's SOAP services: answers each call, by its SOAPAction, with reply(operation) as the
        /// content of its response element, and keeps the request bodies in requests.</summary>
        static LocalServer Agresso(Func<string, string> reply, List<string> requests) => new LocalServer(c =>
        {
            // SOAPAction arrives wrapped in quotes. For an action "a/b/CheckOut", ns becomes "a/b"
            // and op becomes "CheckOut".
            var action = c.Request.Headers["SOAPAction"].Trim('"');
            string ns = action.Substring(0, action.LastIndexOf('/')), op = action.Substring(ns.Length + 1);
            // The list is locked while adding because it is shared between the server callback and
            // the test that reads it afterwards.
            lock (requests) requests.Add(LocalServer.Body(c));
            c.Response.ContentType = "text/xml; charset=utf-8";
            // The reply element is named op + "Response" in the action's namespace, and reply(op)
            // becomes its content, so each canned answer only has to give the Result element.
            LocalServer.Reply(c, 200, $"<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><{op}Response xmlns=\"{ns}\">{reply(op)}</{op}Response></s:Body></s:Envelope>");
        });

        /// <summary>Answers the four QueryEngine calls of a view lookup with one template, "V1", whose result is the given rows, and
        /// DocArchive's check-outs with a document of the given content.</summary>
        static LocalServer View(string agressoQeRows, List<string> requests = null, string fileContent = null) => Agresso(op =>
            op == "CheckOut" ? $"<CheckOutResult><Revision><FileContent>{fileContent}</FileContent></Revision></CheckOutResult>"
            : op == "CancelCheckOut" ? "<CancelCheckOutResult />"
            : op == "GetTemplateList" ? "<GetTemplateListResult><TemplateHeaderList><TemplateHeader><TemplateId>42</TemplateId><Name>V1</Name></TemplateHeader></TemplateHeaderList></GetTemplateListResult>"
            : op == "GetSearchCriteria" ? "<GetSearchCriteriaResult><SearchCriteriaPropertiesList><SearchCriteriaProperties><ColumnName>Description</ColumnName><DataType>10</DataType></SearchCriteriaProperties></SearchCriteriaPropertiesList></GetSearchCriteriaResult>"
            : op == "GetTemplateResultOptions" ? "<GetTemplateResultOptionsResult><ShowDescriptions>false</ShowDescriptions><RemoveHiddenColumns>false</RemoveHiddenColumns></GetTemplateResultOptionsResult>"
            : "<GetTemplateResultAsXMLResult><TemplateResult>" + SecurityElement.Escape("<Agresso>" + agressoQeRows + "</Agresso>") + "</TemplateResult></GetTemplateResultAsXMLResult>", requests ?? new List<string>());

        /// <summary>
        /// Builds a unique path but does not create the folder. Because the folder is unique,
        /// Directory.GetFiles(dir).Single() in later tests finds only the file from this run.
        /// </summary>
        static string Folder() => Path.Combine(Path.GetTempPath(), "agresso-" + Guid.NewGuid().ToString("N"));

        [Fact]
        public void ExportWritesAQueuedWorkorderAsATabSeparatedFile()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var dir = Folder();
            // The workorder's id 55 is used in the file name and in the third field. The four int
            // values are chosen to be distinct, so the field order can be checked.
            var job = Queue(company, 7, "<id>55</id><str_no>C1</str_no><str_workingsite>Site</str_workingsite><str_project>P1</str_project><int_status>4</int_status>"
                + "<time_created>2025-03-10T08:00:00</time_created><time_modified>2025-03-11T21:30:00</time_modified><int_custom2>2</int_custom2><int_custom3>3</int_custom3><int_custom5>5</int_custom5>");
            // Type 206 is the export job. parameter1 is written as the first field, parameter3
            // appears as the user, parameter4 is the output folder and parameter6 is the file name
            // prefix.
            Assert.NotNull(Run(206, company, c => { c.str_parameter1 = "CL"; c.str_parameter2 = "N"; c.str_parameter3 = "user1"; c.str_parameter4 = dir; c.str_parameter6 = "S"; }).time_sync);
            // The file is named prefix_id and read as code page 1252. Index 1 skips the first
            // line, so only the data line is checked.
            var line = File.ReadAllLines(Path.Combine(dir, "S_55.txt"), Encoding.GetEncoding(1252))[1].Split('\t');
            // The third field is the workorder id, and the fourth is time_modified formatted as
            // "yyyy-MM-dd HH:mm:ss".
            Assert.Equal(new[] { "CL", "Site", "55", "2025-03-11 21:30:00" }, line.Take(4));
            // The expected values are "202502", the current yyyyMM month, a literal "C",
            // parameter3's user, then int_custom5, int_custom2 and int_custom3 in that order, an
            // empty field, the project and str_no.
            Assert.Equal(new[] { "202502", DateTime.Now.ToString("yyyyMM"), "C", "user1", "5", "2", "3", "", "P1", "C1" }, line.Skip(4));
            // A successful export stamps time_completed on the queue row it consumed.
            using (var db = Db()) Assert.NotNull(db.ExternalSyncs.Single(x => x.id == job.id).time_completed);
        }

        [Fact]
        public void SyncIdNumbersThePreinvoiceAndQueuesItsWorkordersForExport()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var pre = new PreInvoice();
            using (var db = Db()) { db.PreInvoice.Add(pre); db.SaveChanges(); }
            // The workorder is linked to the preinvoice. SyncId should queue it for export once
            // the preinvoice gets its number.
            var wo = Workorder.Create(company, w => { w.PreInvoiceId = pre.id; w.ManagerId = 0; w.ProjectNumber = "P9"; });
            using (var db = Db()) { db.Workorder.Add(wo); db.SaveChanges(); }
            var requests = new List<string>();
            // The row's description "Melroro:" + pre.id ties it to this preinvoice, and
            // ext_inv_ref 777 is the number expected to be stored.
            using (var api = View($"<AgressoQE><description>Melroro:{pre.id}</description><ext_inv_ref>777</ext_inv_ref></AgressoQE>", requests))
                Assert.NotNull(Run(219, company, c => { c.str_parameter1 = api.Url; c.str_parameter5 = "V1"; }).time_sync);
            // The view's criteria and options go back whole: its Description criterion with the job's filter, hidden columns off.
            Assert.Contains("<ColumnName>Description</ColumnName><RestrictionType>=</RestrictionType><FromValue>Melroro:*</FromValue>", requests.Last());
            // DataType 10 appears only in the canned GetSearchCriteria answer. Finding it in the
            // last request shows GetViewDataAsXML sends back the server's own criteria objects
            // with only the matching column's values overwritten.
            Assert.Contains("<DataType>10</DataType>", requests.Last());
            Assert.Contains("<RemoveHiddenColumns>true</RemoveHiddenColumns>", requests.Last());
            using (var db = Db())
            {
                // int_documentno takes the view row's ext_inv_ref.
                Assert.Equal(777, db.PreInvoice.Single(x => x.id == pre.id).int_documentno);
                // The queued export row points back to the workorder through WriteBackId, stored
                // as the id's string.
                Assert.Equal(wo.Id.ToString(), db.ExternalSyncs.Single(x => x.int_company == company && x.int_objecttype == 7).WriteBackId);
            }
            // The queued row is what the export reads.
            var dir = Folder();
            // This second job reads the row that SyncId queued. It needs no ERP, so parameter1 is
            // left unset.
            Run(206, company, c => { c.str_parameter4 = dir; c.str_parameter6 = "S"; });
            // Field 12 is the project. Counting from 0: four leading fields, two periods, "C", the
            // user, three customs, an empty field, and then the project.
            Assert.Equal("P9", File.ReadAllLines(Path.Combine(dir, $"S_{wo.Id}.txt"))[1].Split('\t')[12]);
        }

        [Fact]
        public void SyncIdLeavesThePreinvoiceUnnumberedWhileItsWorkordersCantBeQueued()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var pre = new PreInvoice();
            using (var db = Db()) { db.PreInvoice.Add(pre); db.SaveChanges(); }
            // A line break pasted from a word processor (a vertical tab) that XML can't hold.
            var wo = Workorder.Create(company, w => { w.PreInvoiceId = pre.id; w.ManagerId = 0; w.Comment = "Ring\vportvakten"; });
            using (var db = Db()) { db.Workorder.Add(wo); db.SaveChanges(); }
            using (var api = View($"<AgressoQE><description>Melroro:{pre.id}</description><ext_inv_ref>778</ext_inv_ref></AgressoQE>"))
            {
                // The failed queueing is reported on the config's str_syncerror.
                Assert.NotNull(Run(219, company, c => { c.str_parameter1 = api.Url; c.str_parameter5 = "V1"; }).str_syncerror);
                // The comment is replaced with plain text in place, so the second run sees the
                // same workorder.
                using (var db = Db()) { db.Workorder.Single(x => x.Id == wo.Id).Comment = "Ring portvakten"; db.SaveChanges(); }
                // A successful run leaves str_syncerror null, so the earlier error does not
                // persist on the config.
                Assert.Null(Run(219, company, c => { c.str_parameter1 = api.Url; c.str_parameter5 = "V1"; }).str_syncerror);
            }
            using (var db = Db())
            {
                Assert.Equal(778, db.PreInvoice.Single(x => x.id == pre.id).int_documentno);
                // Single would throw if the failed run had also left a queue row, so this also
                // checks that only one row exists for the workorder.
                Assert.Equal(wo.Id.ToString(), db.ExternalSyncs.Single(x => x.int_company == company && x.int_objecttype == 7).WriteBackId);
            }
        }

        [Fact]
        public void TimereportExportPostsAnApprovedReportAsDebitAndCredit()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // Custom5 = 9 is the value expected in Dim1.
            var wo = Workorder.Create(company, w => w.Custom5 = 9);
            using (var db = Db()) { db.Workorder.Add(wo); db.SaveChanges(); }
            // Status 1 with no previous status is an approved report. Quantity 2.5 at pricebuy 400
            // gives the 1000 expected below.
            Queue(company, 8, $"<id>71</id><int_status>1</int_status><int_workorder>{wo.Id}</int_workorder><str_project>P7</str_project><time_date>{DateTime.Today:yyyy-MM-dd}</time_date>"
                + "<row><str_name>Work</str_name><dec_quantity>2.5</dec_quantity><dec_pricebuy>400</dec_pricebuy><str_voucher_account>4010</str_voucher_account><str_voucher_counteraccount>2990</str_voucher_counteraccount></row>");
            var dir = Folder();
            // Type 215 is the time report export. parameter7 and parameter8 each map one GL
            // dimension to a source, here Dim1 to the workorder's Custom5 and Dim2 to the
            // workorder's project.
            Assert.NotNull(Run(215, company, c => { c.str_parameter4 = dir; c.str_parameter11 = "'TR'yyyyMMdd'##'"; c.str_parameter7 = "Dim1=WorkorderCustom5OrSalesmanCategory"; c.str_parameter8 = "Dim2=workorder.str_project"; }).time_sync);
            XNamespace agr = "http://services.agresso.com/schema/ABWTransaction/2011/11/14", lib = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14";
            var t = XDocument.Load(Directory.GetFiles(dir).Single()).Descendants(agr + "Transaction").ToList();
            // Amounts are parsed and formatted with "0", so a value written as 1000.00 still
            // compares as "1000". The debit line comes first.
            Assert.Equal(new[] { "1000", "-1000" }, t.Select(x => decimal.Parse(x.Element(agr + "Amounts").Element(lib + "Amount").Value).ToString("0")));
            // The debit goes to str_voucher_account and the credit to str_voucher_counteraccount.
            Assert.Equal(new[] { "4010", "2990" }, t.Select(x => x.Element(agr + "GLAnalysis").Element(lib + "Account").Value));
            Assert.Equal("9", t[0].Element(agr + "GLAnalysis").Element(lib + "Dim1").Value);
            // Dim2 is checked on the credit line. It comes from the queued str_project P7.
            Assert.Equal("P7", t[1].Element(agr + "GLAnalysis").Element(lib + "Dim2").Value);
        }

        [Fact]
        public void TimereportExportReversesAnUnapprovedReportOnTheAccountsItWasPostedTo()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var wo = Workorder.Create(company, w => w.Custom5 = 9);
            using (var db = Db()) { db.Workorder.Add(wo); db.SaveChanges(); }
            // Status 0 with int_status_previous 1 marks a report that was approved and is now
            // withdrawn.
            Queue(company, 8, $"<id>72</id><int_status>0</int_status><int_status_previous>1</int_status_previous><int_workorder>{wo.Id}</int_workorder><str_project>P7</str_project><time_date>{DateTime.Today:yyyy-MM-dd}</time_date>"
                + "<row><str_name>Work</str_name><dec_quantity>2.5</dec_quantity><dec_pricebuy>400</dec_pricebuy><str_voucher_account>4010</str_voucher_account><str_voucher_counteraccount>2990</str_voucher_counteraccount></row>");
            var dir = Folder();
            Assert.NotNull(Run(215, company, c => { c.str_parameter4 = dir; c.str_parameter11 = "'TR'yyyyMMdd'##'"; c.str_parameter7 = "Dim1=WorkorderCustom5OrSalesmanCategory"; c.str_parameter8 = "Dim2=workorder.str_project"; }).time_sync);
            XNamespace agr = "http://services.agresso.com/schema/ABWTransaction/2011/11/14", lib = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14";
            var t = XDocument.Load(Directory.GetFiles(dir).Single()).Descendants(agr + "Transaction").ToList();
            // The approval posted 1000 to 4010 and -1000 to 2990; the reversal takes them back from the same accounts.
            Assert.Equal(new[] { "-1000", "1000" }, t.Select(x => decimal.Parse(x.Element(agr + "Amounts").Element(lib + "Amount").Value).ToString("0")));
            // The accounts stay in the same order as on approval. Only the amount signs flip.
            Assert.Equal(new[] { "4010", "2990" }, t.Select(x => x.Element(agr + "GLAnalysis").Element(lib + "Account").Value));
        }

        [Fact]
        public void ExportWritesAQueuedInvoiceAsAnAbwOrder()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var pre = new PreInvoice();
            using (var db = Db()) { db.PreInvoice.Add(pre); db.SaveChanges(); }
            // The invoice row's WriteBackId is the preinvoice id, which the order number below is
            // built from.
            Queue(company, 2, "<str_no>C1</str_no><str_assigner>Buyer AB</str_assigner><time_date>2025-03-10</time_date>"
                + "<row><str_type_of_row>A</str_type_of_row><str_name>Screw</str_name><str_imported_articleno>A1</str_imported_articleno><dec_price>5</dec_price><dec_pricesum>50</dec_pricesum><dec_quantity>10</dec_quantity></row>"
                + "<row><str_type_of_row>T</str_type_of_row><str_name>Note</str_name></row><row><str_type_of_row>T</str_type_of_row><str_name>More</str_name></row>", pre.id.ToString());
            var dir = Folder();
            // An empty parameter7 and the pattern in parameter9 go to the invoice export.
            // parameter18 becomes the seller name.
            Assert.NotNull(Run(206, company, c => { c.str_parameter1 = "CL"; c.str_parameter4 = dir; c.str_parameter7 = ""; c.str_parameter9 = "'LG'yyMMdd'##'"; c.str_parameter18 = "seller1"; }).time_sync);
            XNamespace agr = "http://services.agresso.com/schema/ABWOrder/2011/11/14";
            var order = XDocument.Load(Directory.GetFiles(dir).Single()).Root.Element(agr + "Order");
            // OrderNo is 80100000 plus the preinvoice id, so a preinvoice with id 25 gives
            // 80100025.
            Assert.Equal((80100000 + pre.id).ToString(), order.Element(agr + "OrderNo").Value);
            Assert.Equal("seller1", order.Element(agr + "Header").Element(agr + "Seller").Element(agr + "Name").Value);
            // The article row and one text detail holding both text rows.
            var details = order.Element(agr + "Details").Elements(agr + "Detail").ToList();
            // The article row keeps its imported article number. The two "T" rows collapse into a
            // single detail with the code "TXT".
            Assert.Equal(new[] { "A1", "TXT" }, details.Select(x => x.Element(agr + "BuyerProductCode").Value));
            // Info holds "More", the text of the second text row.
            Assert.Equal("More", details[1].Element(agr + "ProductSpecification").Element(agr + "Info").Value);
            // TotalExclTax is 50, the article row's dec_pricesum (10 at 5 each). The text rows add
            // nothing.
            Assert.Equal("50", order.Element(agr + "Summary").Element(agr + "TotalExclTax").Value);
        }

        [Fact]
        public void SupplierInvoiceImportStoresTheVoucherWithItsDocumentsAsOnePdf()
        {
            // The random voucher number is later used to find the stored invoice, through
            // int_documentno.
            int company = Rnd.Next(100000, int.MaxValue), voucher = Rnd.Next(100000, int.MaxValue);
            var wo = Workorder.Create(company);
            using (var db = Db()) { db.Workorder.Add(wo); db.SaveChanges(); }
            var pdf = new MemoryStream();
            // A one-page PDF is saved to memory. Its base64 form is served as the CheckOut
            // FileContent, so the import gets a real document to store.
            var doc = new PdfSharp.Pdf.PdfDocument(); doc.AddPage(); doc.Save(pdf);
            // One view row serves both the invoice view and the document view.
            var requests = new List<string>();
            // dim_4 carries the workorder id, and doc_guid with doc_type are what the DocArchive
            // check-out is asked for.
            using (var api = View($"<AgressoQE><account>4000</account><voucher_no>{voucher}</voucher_no><dim_4>{wo.Id}</dim_4><amount>125</amount><ext_inv_ref>F-1</ext_inv_ref>"
                + "<voucher_date>2025-03-10T00:00:00</voucher_date><due_date>2025-04-10T00:00:00</due_date><doc_guid>G1</doc_guid><doc_type>LEVBILAGA</doc_type><file_name>f</file_name><file_suffix>pdf</file_suffix></AgressoQE>",
                requests, Convert.ToBase64String(pdf.ToArray())))
            {
                // Both view names are "V1", so the same canned row answers both queries.
                // parameter9 points the DocArchive client at the same local server.
                var c = Run(214, company, x => { x.str_parameter1 = api.Url; x.str_parameter5 = "V1"; x.str_parameter6 = "V1"; x.str_parameter9 = api.Url; });
                Assert.Null(c.str_syncerror);
                // The recorded bodies show that DocArchive was asked for document G1.
                Assert.Contains(requests, r => r.Contains("<DocId>G1</DocId>") && r.Contains("CheckOut"));
            }
            using (var db = Db())
            {
                var si = db.SupplierInvoices.Single(x => x.int_company == company && x.int_documentno == voucher);
                // The voucher's amount 125 becomes the single invoice line.
                Assert.Equal(125m, db.supplierinvoice_line.Single(x => x.int_supplierinvoice == si.id).dec_amount);
                // The checked-out PDF ends up in the invoice's blob.
                Assert.NotNull(db.SupplierInvoiceBlob.Single(x => x.SupplierInvoiceId == si.id).Invoice);
            }
        }

        public static IEnumerable<object[]> ImportJobs => new[]
        {
            Job(199, "<article>A{0}</article><art_descr>Skruv</art_descr>", (db, co, k) => db.imported_article.Any(x => x.int_company == co && x.str_no == "A" + k && x.str_name == "Skruv")),
            Job(204, "<apar_id>K{0}</apar_id><apar_name>Kund AB</apar_name><address>Gatan\n  1</address>", (db, co, k) => db.imported_customer.Any(x => x.int_company == co && x.str_no == "K" + k && x.str_invoice_address1 == "Gatan 1")),
            Job(209, "<apar_id>S{0}</apar_id><apar_name>Lev AB</apar_name><address>Vagen 2</address><e_mail>a@b.se, c@d.se</e_mail>", (db, co, k) => db.imported_supplier.Any(x => x.int_company == co && x.str_number == "S" + k && x.str_email == "a@b.se,c@d.se")),
            Job(204, "<apar_id>K{0}</apar_id>", (db, co, k) => db.imported_customer.Any(x => x.int_company == co && x.str_no == "K" + k)),
            Job(209, "<apar_id>S{0}</apar_id>", (db, co, k) => db.imported_supplier.Any(x => x.int_company == co && x.str_number == "S" + k)),
            Job(202, "<article>A{0}</article><sales_amt>12.5</sales_amt>", (db, co, k) => db.imported_price.Any(x => x.int_company == co && x.str_no == "A" + k && x.dec_price == 12.5m)),
            Job(200, "<dim_value>P{0}</dim_value><description>Bygget</description>", (db, co, k) => db.imported_project.Any(x => x.int_company == co && x.str_code_of_project == "P" + k && x.str_name == "Bygget")),
            Job(201, "<dim_value>12{0}</dim_value><description>Bygget</description><period_from>202501</period_from>", (db, co, k) => db.project.Any(x => x.int_company == co && x.str_project == "12" + k && x.int_project1 == 12)),
            Job(205, "<article>M{0}</article><art_descr>Skruv</art_descr><unit_code>st</unit_code><unit_price>3</unit_price>", (db, co, k) => db.article_imported_link.Any(x => x.int_company == co && x.str_imported_articleno == "M" + k)),
        };

        /// <summary>
        /// The array order must match the theory's parameters: type, row, stored.
        /// </summary>
        static object[] Job(int type, string row, Func<Entities, int, string, bool> stored) => new object[] { type, row, stored };

        [Theory, MemberData(nameof(ImportJobs))]
        public void ImportJobReadsItsViewIntoItsTable(int type, string row, Func<Entities, int, string, bool> stored)
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // A 7-digit key makes the stored row unique to this run, even within one company.
            var key = Rnd.Next(1000000, 9999999).ToString();
            using (var api = View("<AgressoQE>" + string.Format(row, key) + "</AgressoQE>"))
                Assert.Null(Run(type, company, c => { c.str_parameter1 = api.Url; c.str_parameter5 = "V1"; }).str_syncerror);
            using (var db = Db()) Assert.True(stored(db, company, key));
        }

        [Fact]
        public void SanitizingKeepsAnEscapedAmpersandThatSpansTwoChunks()
        {
            // The reader is read 2048 characters at a time: the '&' is the 2047th, so "amp;" begins the next chunk.
            var text = "<a>" + new string('x', 2043) + "&amp;b</a>";
            // Root.Value unescapes the entity, so the text must end in a single "&b". That only
            // holds if the entity split across two chunks is read back whole.
            Assert.Equal(new string('x', 2043) + "&b", Common.SanitizeXmlString(text).Root.Value);
        }

        [Fact]
        public void InvoiceImportRecordsInvoicesOfNumberedPreinvoices()
        {
            // The random docNo becomes both the preinvoice's number and the view row's
            // ext_inv_ref, which links the two.
            int company = Rnd.Next(100000, int.MaxValue), docNo = Rnd.Next(100000, int.MaxValue);
            var pre = new PreInvoice { int_documentno = docNo, str_assigner = "Kund AB" };
            using (var db = Db()) { db.PreInvoice.Add(pre); db.SaveChanges(); }
            // This job takes its view name from parameter9, not parameter5.
            using (var api = View($"<AgressoQE><description>Melroro:{pre.id}</description><ext_inv_ref>{docNo}</ext_inv_ref><amount>-80</amount><voucher_date>2025-03-10T00:00:00</voucher_date></AgressoQE>"))
                Assert.NotNull(Run(249, company, c => { c.str_parameter1 = api.Url; c.str_parameter9 = "V1"; }).time_sync);
            using (var db = Db())
            {
                var inv = db.imported_invoice.First(x => x.int_company == company && x.int_documentno == docNo);
                // The sum keeps the view row's negative -80. The customer name comes from the
                // preinvoice's str_assigner, since the view row has no name.
                Assert.Equal(new object[] { "K", -80m, "Kund AB" }, new object[] { inv.str_invoicetype, inv.dec_sum, inv.str_customername });
            }
        }
    }
}

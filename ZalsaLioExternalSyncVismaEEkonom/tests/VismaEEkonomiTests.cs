/*
 * End-to-end tests that run sync jobs through the program's service container against a local HTTP
 * server and a real SQL database. Each test seeds rows for its own company number, calls Run with
 * a resource type and a function that builds the API's answers, and then checks the recorded
 * requests and the rows the job wrote. Run seeds the expired token once per company, resets the
 * request log and the answer function, builds the sync config and checks the token refresh. Page
 * and Api build the JSON answers, while Sql and Row do all database reads and writes with the
 * company bound as @c.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Tests
{
    /// <summary>
    /// Each job runs through the program's strategy against one LocalServer standing in for eAccounting (Parameter1), its
    /// identity server (Parameter4) and, by MELRORO_HOSTS, the payroll and identity hosts fixed in code; the setting is made
    /// before any test, as the fixed URLs are read once. The stored token has expired, so every run first refreshes it.
    /// </summary>
    public class VismaEEkonomiTests
    {
        /// <summary>
        /// Body of every answer except the token endpoint. It is static because the server is
        /// static, so Run replaces it before each job.
        /// </summary>
        static Func<HttpListenerContext, string> _answer;
        /// <summary>
        /// Log of every request the server saw, in the form "METHOD path?query Authorization body".
        /// Tests match these strings with StartsWith and Contains. The log is locked because
        /// requests are handled on listener threads.
        /// </summary>
        static readonly List<string> _requests = new List<string>();
        /// <summary>
        /// Every reply has status 200, so these tests never exercise error answers. The token path
        /// always hands out access token "fresh" and refresh token "r2", valid for 3600 seconds.
        /// </summary>
        static readonly LocalServer _server = new LocalServer(c =>
        {
            var body = LocalServer.Body(c);
            lock (_requests) _requests.Add($"{c.Request.HttpMethod} {c.Request.Url.PathAndQuery} {c.Request.Headers["Authorization"]} {body}");
            LocalServer.Reply(c, 200, c.Request.Url.AbsolutePath == "/connect/token" ? "{\"access_token\":\"fresh\",\"refresh_token\":\"r2\",\"expires_in\":3600}" : _answer(c));
        });
        /// <summary>
        /// The server address without its trailing slash. It serves as the eAccounting and identity
        /// base URL in each config and as the target of the host mapping.
        /// </summary>
        static readonly string Url = _server.Url.TrimEnd('/');

        /// <summary>
        /// Maps both fixed host names to the local server as comma-separated host=url pairs.
        /// Setting this in the static constructor makes it run before any test touches the
        /// program's services.
        /// </summary>
        static VismaEEkonomiTests() => Environment.SetEnvironmentVariable("MELRORO_HOSTS", $"vlsapi.vismaonline.com={Url},identity.vismaonline.com={Url}");

        /// <summary>
        /// A fresh non-negative company per test instance, so rows from different tests never meet.
        /// The mask clears the sign bit: for example, the bytes of -5 (0xFFFFFFFB) become
        /// 0x7FFFFFFB, which is 2147483643.
        /// </summary>
        readonly int _company = BitConverter.ToInt32(Guid.NewGuid().ToByteArray(), 0) & int.MaxValue;

        /// <summary>
        /// Returns the first column of the first row, or null when the statement yields no row.
        /// Plain inserts therefore return null, and inserts with "output inserted.id" return the
        /// new id.
        /// </summary>
        object Sql(string sql, params object[] values) => Row(sql, values)?[0];

        /// <summary>
        /// Opens a new connection for each statement, so nothing is shared or kept open between
        /// calls.
        /// </summary>
        object[] Row(string sql, params object[] values)
        {
            using (var conn = new SqlConnection(ProgramServices.Dsn))
            {
                conn.Open();
                var cmd = new SqlCommand(sql, conn);
                // @c is bound on every command, whether the SQL uses it or not.
                cmd.Parameters.AddWithValue("@c", _company);
                // Extra values become @p0, @p1 and so on, in the order given. A null must be
                // passed as DBNull.Value, as the export theory does for its optional update id.
                for (var i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                using (var reader = cmd.ExecuteReader())
                {
                    // No row gives null rather than an empty array, which Sql turns into a null
                    // result.
                    if (!reader.Read()) return null;
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    return row;
                }
            }
        }

        /// <summary>
        /// Runs one job and returns its result. The optional set callback edits the config after
        /// the defaults are filled in and before the job is created.
        /// </summary>
        IExternalSyncResult Run(int resourceType, Func<HttpListenerContext, string> answer, Action<ExternalSyncConfig> set = null)
        {
            // The token row is inserted only if the company has none yet. A second Run in the same
            // test therefore reuses whatever token the first run stored. The seeded token expires
            // at once (expires_in 0) and carries refresh token "r1".
            if (Sql("select id from external_sync_token where int_company = @c") == null)
                Sql("insert into external_sync_token (int_company, str_name, str_data, time_created, time_modified) values (@c, 'vismaonline', @p0, @p1, @p1)",
                    "{\"access_token\":\"old\",\"refresh_token\":\"r1\",\"expires_in\":0}", DateTime.Now);
            // Clearing the log here means later assertions see only this run's requests.
            lock (_requests) _requests.Clear();
            _answer = answer;
            // Parameter2 and Parameter3 are the client credentials. Together they must give the
            // Basic header checked below, which is the Base64 of "id:secret".
            var config = new ExternalSyncConfig { ResourceType = resourceType, Company = _company, Parameter1 = Url, Parameter2 = "id", Parameter3 = "secret", Parameter4 = Url };
            // Salary jobs use set to move the credentials into Parameter1 and Parameter2. Export
            // tests use it to set Parameter5 or Parameter6.
            set?.Invoke(config);
            var result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            // Checked only when the job made requests. If any request carried "Bearer fresh", the
            // token must have come from the token endpoint. Otherwise the log must hold the
            // refresh POST with r1. In the salary test's second run the stored token is already
            // fresh, so no refresh is expected and the first branch passes.
            if (_requests.Count > 0 && !_requests.Any(r => r.Contains("Bearer fresh")))
                Assert.Contains("POST /connect/token Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("id:secret")) + " grant_type=refresh_token&refresh_token=r1", _requests);
            return result;
        }

        /// <summary>
        /// Wraps rows as page 1 of 1, so a paging job stops after one request. Page("") gives an
        /// empty Data list.
        /// </summary>
        static string Page(string rows) => "{\"Meta\":{\"CurrentPage\":1,\"TotalNumberOfPages\":1},\"Data\":[" + rows + "]}";

        [Fact]
        public void ArticleImportStoresEachArticleWithItsAccountCoding()
        {
            var guid = Guid.NewGuid();
            // Resource type 268. The article list is answered on /v2/articles, and every other
            // path gets the account coding object.
            var result = Run(268, c => c.Request.Url.AbsolutePath == "/v2/articles"
                ? Page("{\"Id\":\"" + guid + "\",\"Number\":\"A1\",\"Name\":\"Hammer\",\"CodingId\":\"k1\",\"PurchasePrice\":12.5}")
                : "{\"VatRatePercent\":0.25,\"DomesticSalesSubjectToVatAccountNumber\":3001}");
            Assert.True(result.Changes);
            // The article's CodingId "k1" must lead to a GET of that coding with the refreshed
            // token.
            Assert.Contains("GET /v2/articleaccountcodings/k1 Bearer fresh ", _requests);
            var row = Row("select str_no, str_name, dec_pricebuy, dec_vatpercent, str_salesaccount, guid_id from imported_article where int_company = @c");
            // Compares all stored columns as one tuple. The rate 0.25 must be stored as 25, and
            // account 3001 as the string "3001".
            Assert.Equal(("A1", "Hammer", 12.5m, 25m, "3001", guid), ((string)row[0], (string)row[1], Convert.ToDecimal(row[2]), Convert.ToDecimal(row[3]), (string)row[4], (Guid)row[5]));
        }

        [Fact]
        public void CustomerExportPostsTheCustomerAndCompletesTheRow()
        {
            // Queues object type 0 with the customer data. The output clause returns the new
            // external_sync id for the checks below.
            var id = Sql("insert into external_sync (int_company, int_objecttype, str_data, time_created) output inserted.id values (@c, 0, @p0, @p1)",
                "<str_assigner>Bygg AB</str_assigner><str_corporateno>5561234567</str_corporateno><int_buildservice>1</int_buildservice>", DateTime.Now);
            // Export jobs run under resource type 281. GETs get a terms-of-payment page with id
            // "t30", and the POST answer gives customer number "K77".
            Run(281, c => c.Request.HttpMethod == "GET" ? Page("{\"Id\":\"t30\",\"NumberOfDays\":30}") : "{\"CustomerNumber\":\"K77\"}");
            var post = _requests.Find(r => r.StartsWith("POST /v2/customers Bearer fresh "));
            // The corporate number 5561234567 must appear in the posted body as "SE556123456701".
            Assert.Contains("\"SE556123456701\"", post);
            Assert.Contains("\"t30\"", post);
            // Selected only when time_completed is set, so a null here also fails when the row was
            // not completed.
            Assert.Equal("K77", Sql("select str_updateid from external_sync where id = @p0 and time_completed is not null", id));
        }

        [Fact]
        public void InvoiceReadbackStoresTheInvoiceNumberOnThePreInvoice()
        {
            var draft = Guid.NewGuid();
            var preInvoice = Sql("insert into preinvoice (int_documentno) output inserted.id values (0)");
            // A queued read-back of object type 2 with read-back flag 1. guid_id holds the draft
            // id, and int_writebackid holds the preinvoice id as text.
            var id = Sql("insert into external_sync (int_company, int_objecttype, int_readback, guid_id, int_writebackid, time_created) output inserted.id values (@c, 2, 1, @p0, @p1, @p2)", draft, preInvoice.ToString(), DateTime.Now);
            // Every path gets the same one-invoice page with invoice number 5001.
            Assert.True(Run(287, c => Page("{\"Id\":\"x\",\"InvoiceNumber\":5001}")).Changes);
            Assert.Contains(_requests, r => r.StartsWith("GET /v2/customerinvoices?") && r.Contains(draft.ToString()));
            Assert.Equal(5001, Sql("select int_documentno from preinvoice where id = @p0", preInvoice));
            // The read-back flag must be reset to 0 once the number is written back.
            Assert.Equal(0, Sql("select int_readback from external_sync where id = @p0", id));
        }

        /// <summary>Answers each path the job asks for with the given body, lists wrapped as one page (an unknown path: an empty page).</summary>
        static Func<HttpListenerContext, string> Api(params string[] routes) => c =>
        {
            // routes holds pairs of path then body, matched on the path only, whatever the HTTP
            // method. A body in square brackets has them stripped and goes through Page, so
            // "[{...}]" becomes Page("{...}").
            for (var i = 0; i < routes.Length; i += 2)
                if (c.Request.Url.AbsolutePath == routes[i]) return routes[i + 1].StartsWith("[") ? Page(routes[i + 1].Substring(1, routes[i + 1].Length - 2)) : routes[i + 1];
            return Page("");
        };

        /// <summary>
        /// Answered on /v2/projects/p1 by the voucher and invoice jobs. The voucher check expects
        /// project number "10" to be stored for rows whose ProjectId is p1.
        /// </summary>
        const string Project = "{\"Id\":\"p1\",\"Number\":\"10\",\"Name\":\"Bygget\",\"Status\":1}";

        public static IEnumerable<object[]> ImportJobs => new[]
        {
            Job(269, "select 1 from imported_supplier where int_company = @c and str_number = @p0 and str_name = 'Lev AB'", "/v2/termsofpayments", "[{\"Id\":\"t1\",\"NumberOfDays\":30}]",
                "/v2/suppliers", "[{\"Id\":\"{g}\",\"SupplierNumber\":\"{k}\",\"Name\":\"Lev AB\",\"TermsOfPaymentId\":\"t1\"}]"),
            Job(270, "select 1 from imported_customer where int_company = @c and str_no = @p0", "/v2/customers", "[{\"Id\":\"{g}\",\"CustomerNumber\":\"{k}\",\"Name\":\"Kund AB\"}]"),
            Job(271, "select 1 from imported_project where int_company = @c and str_code_of_project = @p0 and str_name = 'Bygget'", "/v2/customers", "[{\"Id\":\"c1\",\"CustomerNumber\":\"1\"}]",
                "/v2/projects", "[{\"Id\":\"{g}\",\"Number\":\"{k}\",\"Name\":\"Bygget\",\"CustomerId\":\"c1\",\"Status\":1}]"),
            Job(272, "select 1 from imported_profitcentre where int_company = @c and str_code = @p0 and str_name = 'Service'", "/v2/costcenters",
                "[{\"Id\":\"cc\",\"Name\":\"Avd\",\"Number\":1,\"IsActive\":true,\"Items\":[{\"Id\":\"{g}\",\"CostCenterId\":\"cc\",\"Name\":\"Service\",\"ShortName\":\"{k}\",\"IsActive\":true}]}]"),
            Job(276, "select 1 from imported_price where int_company = @c and str_no = @p0 and dec_price = 10", "/v2/articles", "[{\"Id\":\"{g}\",\"Number\":\"{k}\",\"Name\":\"Hammer\",\"NetPrice\":10}]"),
            Job(277, "select 1 from imported_pricelist where int_company = @c and str_no = '1'"),
            Job(278, "select 1 from imported_account where int_company = @c and str_number = @p0 and str_text = 'Kassa'", "/v2/accounts", "[{\"Number\":\"{k}\",\"Name\":\"Kassa\",\"IsActive\":true}]"),
            Job(284, "select 1 from article_imported_link where int_company = @c and str_imported_articleno = @p0", "/v2/articles",
                "[{\"Id\":\"{g}\",\"Number\":\"{k}\",\"Name\":\"Hammer\",\"IsActive\":true,\"NetPrice\":10,\"PurchasePrice\":6,\"UnitAbbreviation\":\"st\",\"CodingId\":\"k1\"}]",
                "/v2/articleaccountcodings/k1", "{\"VatRatePercent\":0.25,\"DomesticSalesSubjectToVatAccountNumber\":3001}"),
            Job(359, "select 1 from imported_currency where int_company = @c and str_code = @p0", "/v2/currencies", "[{\"Id\":\"{g}\",\"Code\":\"{k}\"}]"),
            Job(408, "select 1 from imported_price where int_company = @c and str_no = @p0 and dec_price = 7 and str_pricelist = 'pl'", "/v2/articles", "[{\"Id\":\"{g}\",\"Number\":\"{k}\",\"Name\":\"Hammer\"}]",
                "/v2/salespricelists/prices", "[{\"SalesPriceListId\":\"pl\",\"ArticleId\":\"{g}\",\"NetPrice\":7,\"CurrencyCode\":\"SEK\"}]"),
            Job(409, "select 1 from imported_pricelist where int_company = @c and str_no = @p0 and str_name = 'Standard'", "/v2/salespricelists",
                "[{\"Id\":\"{k}\",\"Name\":\"Standard\",\"Number\":1,\"CurrencyCode\":\"SEK\",\"ChangedUtc\":\"2026-01-01T00:00:00Z\"}]"),
            Job(273, "select 1 from imported_voucher where int_company = @c and str_info = @p0 and dec_sum = -300 and str_project = '10'", "/v2/projects/p1", Project,
                "/v2/vouchers", "[{\"Id\":\"{g}\",\"VoucherDate\":\"2026-03-01T00:00:00\",\"VoucherText\":\"{k}\",\"NumberAndNumberSeries\":\"A 6\",\"VoucherType\":2,\"Rows\":[{\"AccountNumber\":4010,\"DebitAmount\":0,\"CreditAmount\":300,\"ProjectId\":\"p1\"},{\"AccountNumber\":1930,\"DebitAmount\":300,\"CreditAmount\":0}]}]"),
            Job(274, "select 1 from imported_supplierinvoice where int_company = @c and str_supplierinvoiceno = @p0 and dec_total = 125", "/v2/projects/p1", Project,
                "/v2/supplierinvoices", "[{\"Id\":\"{g}\",\"InvoiceNumber\":\"{k}\",\"SupplierName\":\"Lev\",\"TotalAmount\":125,\"InvoiceDate\":\"2026-03-01T00:00:00\",\"VoucherNumber\":\"C 4\",\"CurrencyCode\":\"SEK\",\"Rows\":[{\"AccountNumber\":4010,\"DebetAmount\":100,\"ProjectId\":\"p1\"}]}]"),
            Job(275, "select 1 from imported_invoice where int_company = @c and str_customername = @p0 and dec_sum = 80", "/v2/projects/p1", Project,
                "/v2/customerinvoices", "[{\"Id\":\"{g}\",\"InvoiceCustomerName\":\"{k}\",\"TotalAmount\":100,\"TotalVatAmount\":20,\"InvoiceDate\":\"2026-03-01T00:00:00\",\"CurrencyCode\":\"SEK\",\"Rows\":[{\"AmountNoVat\":80,\"UnitPrice\":80,\"Quantity\":1,\"ProjectId\":\"p1\"}]}]"),
            Job(279, "select 1 from imported_supplierinvoice_payment where int_company = @c and dec_sum = 125 and time_payment_date = '2026-03-05'",
                "/v2/vouchers", "[{\"Id\":\"{g}\",\"VoucherDate\":\"2026-03-05T00:00:00\",\"VoucherType\":11,\"SourceId\":\"{g}\",\"Rows\":[{\"AccountNumber\":1930,\"CreditAmount\":125},{\"AccountNumber\":2440,\"DebitAmount\":125}]}]",
                "/v2/supplierinvoices", "[{\"Id\":\"{g}\",\"VoucherNumber\":\"C 4\",\"CurrencyCode\":\"SEK\",\"InvoiceDate\":\"2026-03-01T00:00:00\"}]"),
            Job(280, "select 1 from imported_invoice_payment where int_company = @c and int_documentno = @p0 and dec_sum = 80",
                "/v2/vouchers", "[{\"Id\":\"{g}\",\"VoucherDate\":\"2026-03-05T00:00:00\",\"VoucherType\":10,\"SourceId\":\"{g}\",\"Rows\":[{\"AccountNumber\":1930,\"DebitAmount\":80,\"CreditAmount\":0},{\"AccountNumber\":3010,\"DebitAmount\":0,\"CreditAmount\":80}]}]",
                "/v2/customerinvoices", "[{\"Id\":\"{g}\",\"InvoiceNumber\":{k},\"CurrencyCode\":\"SEK\"}]"),
        };

        /// <summary>
        /// Packs one case as the object array MemberData expects.
        /// </summary>
        static object[] Job(int type, string stored, params string[] routes) => new object[] { type, stored, routes };

        [Theory, MemberData(nameof(ImportJobs))]
        public void ImportJobStoresWhatTheApiLists(int type, string stored, string[] routes)
        {
            // A six-digit key from 100000 to 999998. Being all digits, it also fits where the JSON
            // places {k} unquoted, as with InvoiceNumber for type 280.
            var key = new Random().Next(100000, 999999).ToString();
            var guid = Guid.NewGuid().ToString();
            // The job must report changes and store a row that the entry's check finds.
            Assert.True(Run(type, Api(routes.Select(r => r.Replace("{k}", key).Replace("{g}", guid)).ToArray())).Changes);
            Assert.NotNull(Sql(stored, key));
        }

        [Fact]
        public void SupplierInvoiceExportBooksTheApprovedInvoiceAndStoresItsVoucherNumber()
        {
            // Status 5 is also written into the queued data below.
            var invoice = Sql("insert into supplierinvoice (int_company, int_status) output inserted.id values (@c, 5)");
            var id = Sql("insert into external_sync (int_company, int_objecttype, str_data, int_writebackid, time_created) output inserted.id values (@c, 3, @p0, @p1, @p2)",
                "<int_status>5</int_status><str_supplier_number>L1</str_supplier_number><str_invoice_number>F9</str_invoice_number><dec_total>125</dec_total><dec_vat_amount>25</dec_vat_amount>"
                + "<str_invoice_date>2026-03-01</str_invoice_date><str_currency_code>SEK</str_currency_code><row><str_account_number>4010</str_account_number><dec_amount>100</dec_amount></row>", invoice.ToString(), DateTime.Now);
            // The supplier invoice path answers its POST with the object body, whose VoucherId is
            // the empty GUID and whose VoucherNumber is "C 7". The voucher list is served as one
            // page.
            Run(281, Api("/v2/suppliers", "[{\"Id\":\"s1\",\"SupplierNumber\":\"L1\"}]", "/v2/supplierinvoices", "{\"Id\":\"i1\",\"VoucherId\":\"" + Guid.Empty + "\",\"VoucherNumber\":\"C 7\"}",
                "/v2/vouchers", "[{\"Id\":\"v1\",\"VoucherDate\":\"2026-03-01T00:00:00\"}]"));
            Assert.Contains(_requests, r => r.StartsWith("POST /v2/supplierinvoices ") && r.Contains("\"SupplierId\":\"s1\"") && r.Contains("\"F9\""));
            Assert.Equal(267, Sql("select int_documentno from supplierinvoice where id = @p0", invoice));
            Assert.NotNull(Sql("select time_completed from external_sync where id = @p0", id));
        }

        [Fact]
        public void SalaryJobsReadEmployeesAndPaycodesAndPostTheReportsTimeRecordsToThePayrollHost()
        {
            var salesman = Sql("insert into salesman (int_company, str_employeenumber, int_deleted) output inserted.id values (@c, 'E1', 0)");
            // Resource type 443 with the credentials moved into Parameter1 and Parameter2. The
            // employee API host comes from the fixed URLs redirected by the host mapping.
            Assert.True(Run(443, Api("/v2/employees", "[{\"Id\":\"emp1\",\"EmployeeNumber\":\"E1\"}]", "/v2/paycodes", "[{\"Id\":\"" + Guid.NewGuid() + "\",\"PaycodeNumber\":\"310\",\"PaycodeName\":\"Overtid\"}]"),
                c => { c.Parameter1 = "id"; c.Parameter2 = "secret"; }).Changes);
            Assert.Equal("emp1", Sql("select str_vismaonline_id from salesman where id = @p0", salesman));
            Assert.Equal("Overtid", Sql("select str_description from imported_salarycode where int_company = @c and str_code = '310'"));

            var report = Sql("insert into salaryreport (int_salesman, int_status) output inserted.id values (@p0, 1)", salesman);
            // Object type 24. The payroll XML is escaped so it sits as text inside the paxml
            // element. str_updateid carries the salary report id.
            Sql("insert into external_sync (int_company, int_objecttype, str_data, str_updateid, time_created) output inserted.id values (@c, 24, @p0, @p1, @p2)",
                "<vismaspirisdata>emp1</vismaspirisdata><paxml>" + System.Security.SecurityElement.Escape("<paxml><tidtransaktioner><tidtrans><datum>2026-03-02</datum><timmar>8</timmar><tidkod>holiday</tidkod></tidtrans></tidtransaktioner></paxml>") + "</paxml>",
                report.ToString(), DateTime.Now);
            // The time code "holiday" in the queued XML must turn into a POST to
            // /v2/shortcuts/holiday.
            Run(281, Api("/v2/shortcuts/holiday", "{\"Id\":\"h1\"}"));
            Assert.Contains(_requests, r => r.StartsWith("POST /v2/shortcuts/holiday Bearer fresh ") && r.Contains("\"EmployeeId\":\"emp1\""));
            // The report must leave status 1 once its time records are sent.
            Assert.NotEqual(1, Sql("select int_status from salaryreport where id = @p0", report));
        }

        /// <summary>
        /// Each case holds an object type, queued data, an optional update id, the expected request
        /// start and a fragment of the posted body. {c}, {p} and {a} stand for the seeded customer,
        /// project and article GUIDs. Project P1 is posted without an update id and put to its GUID
        /// with update id "P1".
        /// </summary>
        public static IEnumerable<object[]> ExportJobs => new[]
        {
            new object[] { 1, "<str_project>P1</str_project><str_workingsite>Bygget</str_workingsite><str_no>K1</str_no><int_status>0</int_status>", null, "POST /v2/projects ", "\"CustomerId\":\"{c}\"" },
            new object[] { 1, "<str_project>P1</str_project><str_workingsite>Bygget 2</str_workingsite><int_status>0</int_status>", "P1", "PUT /v2/projects/{p} ", "\"Bygget 2\"" },
            new object[] { 4, "<str_name>Lev AB</str_name><str_number>L1</str_number><str_organisation_number>5561234567</str_organisation_number>", null, "POST /v2/suppliers ", "\"TermsOfPaymentId\":\"t30\"" },
            new object[] { 2, "<str_no>K1</str_no><str_project>P1</str_project><time_date>2026-03-01</time_date><int_buildservice>0</int_buildservice><row><str_type_of_row>A</str_type_of_row>"
                + "<str_name>Hammer</str_name><str_imported_articleno>A1</str_imported_articleno><dec_quantity>2</dec_quantity><dec_price>50</dec_price></row>", null, "POST /v2/customerinvoicedrafts ", "\"ArticleId\":\"{a}\"" },
        };

        [Theory, MemberData(nameof(ExportJobs))]
        public void ExportJobSendsTheQueuedRowAndCompletesIt(int objectType, string data, string updateId, string request, string sent)
        {
            Guid customer = Guid.NewGuid(), project = Guid.NewGuid(), article = Guid.NewGuid();
            Sql("insert into imported_customer (int_company, str_no, guid_id) values (@c, 'K1', @p0)", customer);
            Sql("insert into imported_project (int_company, str_code_of_project, guid_id) values (@c, 'P1', @p0)", project);
            Sql("insert into imported_article (int_company, str_no, guid_id) values (@c, 'A1', @p0)", article);
            var preInvoice = Sql("insert into preinvoice (int_documentno) output inserted.id values (0)");
            // An absent update id is written as DBNull so the column stays null.
            var id = Sql("insert into external_sync (int_company, int_objecttype, str_data, str_updateid, int_writebackid, time_created) output inserted.id values (@c, @p0, @p1, @p2, @p3, @p4)",
                objectType, data, (object)updateId ?? DBNull.Value, preInvoice.ToString(), DateTime.Now);
            // GETs get the terms page with id "t30", and every other request gets a new id.
            // Parameter5 is "25" in every case.
            Run(281, c => c.Request.HttpMethod == "GET" ? Page("{\"Id\":\"t30\",\"NumberOfDays\":30}") : "{\"Id\":\"" + Guid.NewGuid() + "\"}", c => c.Parameter5 = "25");
            // Turns the placeholders in the expected request and fragment into the GUIDs seeded
            // above.
            string Fill(string x) => x.Replace("{c}", customer.ToString()).Replace("{p}", project.ToString()).Replace("{a}", article.ToString());
            Assert.Contains(_requests, r => r.StartsWith(Fill(request) + "Bearer fresh ") && r.Contains(Fill(sent)));
            Assert.NotNull(Sql("select time_completed from external_sync where id = @p0", id));
        }

        [Fact]
        public void InvoiceExportWithoutAPrivateCustomerVatSettingSendsTheDraft()
        {
            Guid customer = Guid.NewGuid(), article = Guid.NewGuid();
            Sql("insert into imported_customer (int_company, str_no, guid_id) values (@c, 'K1', @p0)", customer);
            Sql("insert into imported_article (int_company, str_no, guid_id) values (@c, 'A1', @p0)", article);
            var preInvoice = Sql("insert into preinvoice (int_documentno) output inserted.id values (0)");
            var id = Sql("insert into external_sync (int_company, int_objecttype, str_data, int_writebackid, time_created) output inserted.id values (@c, 2, @p0, @p1, @p2)",
                "<str_no>K1</str_no><time_date>2026-03-01</time_date><row><str_type_of_row>A</str_type_of_row><str_imported_articleno>A1</str_imported_articleno><dec_quantity>2</dec_quantity><dec_price>50</dec_price></row>",
                preInvoice.ToString(), DateTime.Now);
            // No set callback, so Parameter5 stays unset. No project is seeded, and every request,
            // GETs included, gets a single object with a new id.
            Run(281, c => "{\"Id\":\"" + Guid.NewGuid() + "\"}");
            Assert.Contains(_requests, r => r.StartsWith("POST /v2/customerinvoicedrafts Bearer fresh ") && r.Contains("\"ArticleId\":\"" + article + "\""));
            Assert.NotNull(Sql("select time_completed from external_sync where id = @p0", id));
        }

        [Fact]
        public void InvoiceExportSendsEachAttachmentWithTheDraftsDocumentId()
        {
            Guid draft = Guid.NewGuid();
            Sql("insert into imported_customer (int_company, str_no, guid_id) values (@c, 'K1', @p0)", Guid.NewGuid());
            Sql("insert into imported_article (int_company, str_no, guid_id) values (@c, 'A1', @p0)", Guid.NewGuid());
            var preInvoice = Sql("insert into preinvoice (int_documentno) output inserted.id values (0)");
            var attachment = Sql("insert into attachment (str_filename, str_contenttype, bin_attachment) output inserted.id values ('ritning.pdf', 'application/pdf', @p0)", new byte[] { 37, 80, 68, 70 });
            Sql("insert into external_sync (int_company, int_objecttype, str_data, int_writebackid, time_created) output inserted.id values (@c, 2, @p0, @p1, @p2)",
                "<str_no>K1</str_no><time_date>2026-03-01</time_date><row><str_type_of_row>A</str_type_of_row><str_imported_articleno>A1</str_imported_articleno><dec_quantity>1</dec_quantity><dec_price>50</dec_price></row>"
                + "<int_attachment>" + attachment + "</int_attachment>", preInvoice.ToString(), DateTime.Now);
            // Every answer returns the same draft id, so the attachment POST must reuse that id as
            // its DocumentId. Parameter6 is set to "1" for this run.
            Run(281, c => "{\"Id\":\"" + draft + "\"}", c => c.Parameter6 = "1");
            Assert.Contains(_requests, r => r.StartsWith("POST /v2/salesdocumentattachments/customerinvoicedraft Bearer fresh ") && r.Contains("\"DocumentId\":\"" + draft + "\"") && r.Contains("\"ritning.pdf\""));
        }
    }
}

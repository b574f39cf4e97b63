/*
 * Integration tests that run the Visma.net sync jobs end to end against an in-process LocalServer
 * standing in for the API and the token host, then check the rows written to the database. Most
 * jobs come from the program's own IExternalSyncStrategy, so each test also exercises factory
 * selection by ResourceType. Each test draws a random company id or article number, so its
 * assertions only see rows it wrote itself in a shared database. The verification test skips OAuth
 * with a fixed bearer; the other tests fetch a real token from the LocalServer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.Import.Verifications;
using Config = ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig;

namespace ZalsaLio.ExternalSync.VismaNet.Tests
{
    /// <summary>The jobs as the program joins them (the container's strategy picks the factory), against a LocalServer at the
    /// config's Parameter1; the OAuth token host, fixed in Oauth2Credentials, reaches the LocalServer through MELRORO_HOSTS
    /// (the verification test runs its job with its own VismaNetApiClient over a local bearer).</summary>
    public class VismaNetTests
    {
        /// <summary>
        /// Ids are drawn from 100000 up to int.MaxValue, keeping them clear of small fixed ids and
        /// making clashes between runs unlikely.
        /// </summary>
        static readonly Random Rnd = new Random();
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);
        /// <summary>
        /// Resolves the strategy from the same container the program uses, so the job returned is
        /// whichever registered factory's AppliesTo accepts c.ResourceType.
        /// </summary>
        static IExternalSync Create(Config c) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(c);

        /// <summary>
        /// Acts as both the auth configuration and the authentication method, so a
        /// VismaNetApiClient built on it sends a fixed token without calling any token endpoint.
        /// </summary>
        class LocalBearer : IAuthenticationConfiguration, IAuthentication
        {
            /// <summary>
            /// All credential values are null; this class's Authenticate reads none of them.
            /// </summary>
            public string Url => null; public string ClientId => null; public string ClientSecret => null; public string Username => null; public string Password => null;
            public IAuthentication AuthenticationMethod => this;
            public Task<HttpClient> Authenticate(HttpClient client)
            {
                // "T" is the token the LocalServer handlers and the log assertion expect.
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", "T");
                return Task.FromResult(client);
            }
        }

        [Fact]
        public void VerificationsImportEachLineAsAVoucherExceptExcludedBatchesAndAccounts()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var log = new List<string>();
            // Subaccount segment 1 holds "PC" and segment 2 holds "1020"; with Parameter10 = "2"
            // and Parameter11 = "1" these are expected back as Project "1020" and Dimension3 "PC".
            const string sub = "\"subaccount\":{\"segments\":[{\"segmentId\":1,\"segmentValue\":\"PC\"},{\"segmentId\":2,\"segmentValue\":\"1020\"}]}";
            using (var api = new LocalServer(c =>
            {
                // Only the path and first query parameter are kept, so other query parameters the
                // job adds cannot break the log assertion; the Authorization header is logged to
                // prove the bearer was sent.
                lock (log) log.Add(c.Request.Url.PathAndQuery.Split('&')[0] + " " + c.Request.Headers["Authorization"]);
                LocalServer.Reply(c, 200, "[{\"batchNumber\":\"10\",\"journalTransactionLines\":[{\"accountNumber\":\"1510\"}],\"metadata\":{\"totalCount\":2}},"
                    + "{\"batchNumber\":\"100\",\"transactionDate\":\"2024-03-05T00:00:00\",\"financialPeriod\":\"202403\",\"metadata\":{\"totalCount\":2},\"journalTransactionLines\":["
                    + "{\"lineNumber\":1,\"accountNumber\":\"2640\",\"debitAmount\":30," + sub + "},"
                    + "{\"lineNumber\":2,\"accountNumber\":\"1510\",\"description\":\"Kund\",\"referenceNumber\":\"5001\",\"module\":\"ModuleAR\",\"transactionType\":\"INV\",\"debitAmount\":150,\"debitAmountInCurrency\":15," + sub + "}]}]");
            }))
            {
                // Parameter5 holds account 2640 and Parameter6 a range containing batch 10, the
                // two things the test name says are excluded.
                var config = new Config { ResourceType = 375, Company = company, Parameter1 = api.Url + "API", Parameter5 = "2640", Parameter6 = "5-15", Parameter10 = "2", Parameter11 = "1", Sync = DateTime.Now.AddDays(-1) };
                // Checks only the routing for type 375; the job actually run is built by hand
                // below so it can use LocalBearer instead of OAuth.
                Assert.IsType<ImportVerifications>(Create(config));
                var job = new ImportVerifications(new ImportVerificationsConfig(config), new VismaNetApiClient(new LocalBearer()),
                    ProgramServices.Services.Value.GetRequiredService<IImportedVoucherService>(), ProgramServices.Services.Value.GetRequiredService<IProjectSegmentsParser>());
                Assert.True(job.Run().Changes);
            }
            // A single request: the first page already returns both records that its metadata
            // totalCount of 2 announces.
            Assert.Equal(new[] { "/API/v2/journaltransaction?pageNumber=1 Bearer T" }, log);
            using (var db = Db())
            {
                var v = db.ImportedVoucher.Single(x => x.CompanyId == company);
                Assert.Equal(("F", 5001, 100, 2, "1510", "24", "2024-03-05"), (v.Type, v.DocumentNumber.Value, v.int_verification.Value, v.RowId.Value, v.AccountNumber, v.YearId, v.Date));
                // Sum comes from debitAmount 150 and Debit from debitAmountInCurrency 15;
                // transactionType "INV" is expected to map to ReferenceType "INVOICE".
                Assert.Equal((150m, 15m, "1020", "PC", "INVOICE"), (v.Sum.Value, v.Debit.Value, v.Project, v.Dimension3, v.ReferenceType));
            }
        }

        /// <summary>
        /// A totalCount of 2 matches the two records in most replies, so one page covers each list.
        /// </summary>
        const string Meta = "\"metadata\":{\"totalCount\":2}";
        /// <summary>
        /// One invoice line of 100 whose subaccount has segment 1 = "PC" and segment 2 = "2001".
        /// </summary>
        const string Lines = "[{\"amount\":100,\"subAccount\":{\"segments\":[{\"segmentId\":1,\"segmentValue\":\"PC\"},{\"segmentId\":2,\"segmentValue\":\"2001\"}]}}]";
        /// <summary>A project line, and a line off the project segment: one whose segments lack it, one without segments.</summary>
        const string LinesWithoutSegment = "[{\"amount\":100,\"subAccount\":{\"segments\":[{\"segmentId\":2,\"segmentValue\":\"2001\"}]}},{\"amount\":5,\"subAccount\":{\"segments\":[{\"segmentId\":1,\"segmentValue\":\"PC\"}]}}]";
        /// <summary>
        /// The second line's subAccount is an empty object, so it has no segments list at all.
        /// </summary>
        const string LinesWithoutSegments = "[{\"amount\":100,\"subAccount\":{\"segments\":[{\"segmentId\":2,\"segmentValue\":\"2001\"}]}},{\"amount\":5,\"subAccount\":{}}]";

        /// <summary>Each import as the strategy creates it for the config, the token taken from the LocalServer that stands in for
        /// connect.visma.com and the API; each reply is "path prefix|json": both records answered are stored for the company.</summary>
        [Theory]
        [InlineData(362, "imported_article", "v1/inventory|[{\"inventoryNumber\":\"A1\",\"description\":\"Rör\"," + Meta + "},{\"inventoryNumber\":\"A2\",\"description\":\"Tim\"," + Meta + "}]")]
        [InlineData(362, "imported_article", "v1/inventory|[{\"inventoryNumber\":\"A1\",\"costPriceStatistics\":{\"averageCost\":12.5}," + Meta + "},{\"inventoryNumber\":\"A2\",\"costPriceStatistics\":{\"lastCost\":0.75}," + Meta + "}]")]
        [InlineData(363, "imported_account", "v1/account|[{\"accountCD\":\"1930\",\"description\":\"Bank\"},{\"accountCD\":\"3001\",\"description\":\"Sales\"}]")]
        [InlineData(364, "imported_currency", "v1/currency|[{\"id\":\"EUR\"},{\"id\":\"NOK\"}]")]
        [InlineData(365, "imported_invoice_payment", "v1/customerPayment|[{\"type\":\"Payment\",\"paymentLines\":[{\"refNbr\":\"1\",\"amountPaid\":5}]," + Meta + "},{\"type\":\"Payment\",\"paymentLines\":[{\"refNbr\":\"2\",\"amountPaid\":5}]," + Meta + "}]")]
        [InlineData(366, "imported_invoice", "v1/customerinvoice/|%PDF", "v1/customerCreditNote/|%PDF",
            "v1/customerinvoice|[{\"referenceNumber\":\"101\",\"customer\":{\"name\":\"K\"},\"invoiceLines\":" + Lines + "," + Meta + "}]", "v1/customerCreditNote|[{\"referenceNumber\":\"102\",\"customer\":{\"name\":\"K\"},\"lines\":" + Lines + "}]")]
        [InlineData(366, "imported_invoice", "v1/customerinvoice/|%PDF", "v1/customerCreditNote/|%PDF",
            "v1/customerinvoice|[{\"referenceNumber\":\"103\",\"customer\":{\"name\":\"K\"},\"invoiceLines\":" + LinesWithoutSegment + "," + Meta + "}]", "v1/customerCreditNote|[{\"referenceNumber\":\"104\",\"customer\":{\"name\":\"K\"},\"lines\":" + LinesWithoutSegments + "}]")]
        [InlineData(366, "imported_invoice", "v1/customerinvoice/|%PDF", "v1/customerCreditNote/|%PDF",
            "v1/customerinvoice|[{\"referenceNumber\":\"105\",\"customer\":{\"name\":\"K\"},\"invoiceLines\":" + Lines + ",\"applications\":[{\"amountPaid\":99.5,\"cashDiscountTaken\":0.5,\"balance\":0.25}]," + Meta + "}]", "v1/customerCreditNote|[{\"referenceNumber\":\"106\",\"customer\":{\"name\":\"K\"},\"lines\":" + Lines + "}]")]
        [InlineData(367, "imported_customer", "v1/customer|[{\"number\":\"10001\",\"name\":\"A\",\"status\":\"Active\",\"mainContact\":{},\"mainAddress\":{},\"invoiceContact\":{},\"creditTerms\":{},\"customerClass\":{}," + Meta + "},{\"number\":\"10002\",\"name\":\"B\",\"status\":\"Active\",\"mainContact\":{},\"mainAddress\":{},\"invoiceContact\":{},\"creditTerms\":{},\"customerClass\":{}," + Meta + "}]")]
        [InlineData(368, "imported_pricelist", "v1/customer|[{\"number\":\"1\",\"priceClass\":{\"id\":\"K\",\"description\":\"Kommun\"}," + Meta + "},{\"number\":\"2\",\"priceClass\":{\"id\":\"G\",\"description\":\"Gross\"}," + Meta + "}]")]
        [InlineData(369, "imported_price", "v1/customerSalesPrice|[{\"priceCode\":\"K\",\"inventoryId\":\"A1\",\"price\":9," + Meta + "},{\"priceCode\":\"K\",\"inventoryId\":\"A2\",\"price\":8," + Meta + "}]")]
        [InlineData(370, "imported_profitcentre", "v1/dimension/subaccount/1|{\"segmentId\":1,\"segmentValues\":[{\"valueId\":\"PC\",\"description\":\"Huvud\",\"active\":true},{\"valueId\":\"PC2\",\"description\":\"Filial\"}]}")]
        [InlineData(371, "imported_project", "v1/dimension/subaccount/2|{\"segmentId\":2,\"segmentValues\":[{\"valueId\":\"2001\",\"description\":\"Skola\",\"active\":true},{\"valueId\":\"2002\",\"description\":\"Hus\"}]}")]
        [InlineData(372, "imported_supplierinvoice_payment", "v1/supplierPayment|[{\"type\":\"Payment\",\"paymentLines\":[{\"invoiceRefNbr\":\"1\",\"amountPaid\":5}]," + Meta + "},{\"type\":\"Payment\",\"paymentLines\":[{\"invoiceRefNbr\":\"2\",\"amountPaid\":5}]," + Meta + "}]")]
        [InlineData(373, "imported_supplierinvoice", "v1/supplierInvoice|[{\"referenceNumber\":\"201\",\"supplier\":{\"name\":\"S\"},\"invoiceLines\":[{\"cost\":80,\"subaccount\":{\"segments\":[{\"segmentId\":2,\"segmentValue\":\"2001\"}]}},{\"cost\":20,\"subaccount\":{\"segments\":[{\"segmentId\":2,\"segmentValue\":\"2002\"}]}}],\"metadata\":{\"totalCount\":1}}]")]
        [InlineData(374, "imported_supplier", "v1/supplier|[{\"number\":\"70001\",\"name\":\"A\",\"mainContact\":{},\"mainAddress\":{},\"creditTerms\":{}," + Meta + "},{\"number\":\"70002\",\"name\":\"B\",\"mainContact\":{},\"mainAddress\":{},\"creditTerms\":{}," + Meta + "}]")]
        [InlineData(378, "imported_price", "v1/currency|[{\"id\":\"SEK\",\"isBaseCurrency\":true}]", "v1/customerSalesPrice|[{\"priceType\":\"Base\",\"inventoryId\":\"A1\",\"price\":9,\"currency\":\"SEK\"," + Meta + "},{\"priceType\":\"Base\",\"inventoryId\":\"A2\",\"price\":8,\"currency\":\"SEK\"," + Meta + "}]",
            "v1/inventory|[{\"inventoryNumber\":\"A1\"," + Meta + "},{\"inventoryNumber\":\"A2\"," + Meta + "}]")]
        public void ImportStoresTheRecordsTheApiListsForTheCompany(int type, string table, params string[] replies)
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var tokens = new List<string>();
            using (var api = new LocalServer(c =>
            {
                // A path of "/connect/token" gets a token; any other path is treated as an API
                // call.
                var path = c.Request.Url.AbsolutePath;
                // The form body of each token request is recorded so the credentials sent can be
                // checked after the run.
                if (path == "/connect/token") { lock (tokens) tokens.Add(LocalServer.Body(c)); LocalServer.Reply(c, 200, "{\"access_token\":\"T\",\"expires_in\":3600}"); return; }
                // The first reply whose prefix matches wins. For type 366, "v1/customerinvoice/"
                // is listed before "v1/customerinvoice", so "/API/v1/customerinvoice/101/..." gets
                // "%PDF" while the list call gets the JSON; in the reverse order both would get
                // the JSON. Split stops at the first '|', and unmatched paths get "[]".
                var reply = replies.Select(r => r.Split(new[] { '|' }, 2)).FirstOrDefault(r => path.StartsWith("/API/" + r[0]))?[1] ?? "[]";
                // Any request without "Bearer T" gets 401, so a job that skipped the token request
                // would fail instead of passing.
                LocalServer.Reply(c, c.Request.Headers["Authorization"] == "Bearer T" ? 200 : 401, reply);
            }))
            {
                // Points connect.visma.com at the LocalServer; the variable is process-wide and
                // stays set after the test.
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", "connect.visma.com=" + api.Url);
                // Parameter5 is set only for type 378, the base-price import, which also reads the
                // currency and inventory lists from its three replies.
                var config = new Config { ResourceType = type, Company = company, Parameter1 = api.Url + "API", Parameter2 = "cid", Parameter3 = "sec", Parameter4 = "ten",
                    Parameter5 = type == 378 ? "Baspris" : null, Parameter10 = "2", Parameter11 = "1", Sync = DateTime.Now.AddDays(-1) };
                Assert.True(Create(config).Run().Changes);
            }
            // Parameter2, Parameter3 and Parameter4 must appear as client_id, client_secret and
            // tenant_id, in that order, in the first token request.
            Assert.StartsWith("grant_type=client_credentials&client_id=cid&client_secret=sec&tenant_id=ten&", tokens[0]);
            // Each reply lists two records, so every table must hold exactly two rows for this
            // run's company.
            Assert.Equal(2, Convert.ToInt32(Melroro.Tests.Db.Scalar($"select count(*) from {table} where int_company = @p0", company)));
        }

        [Fact]
        public void MelroroArticleImportStoresTheInventoryAsArticles()
        {
            // Articles are looked up by number rather than company, so the number itself is
            // randomised.
            string no = "VN" + Rnd.Next(100000, int.MaxValue);
            // Every non-token path gets the same single article, with Meta's count changed from 2
            // to 1 to match it.
            using (var api = new LocalServer(c => LocalServer.Reply(c, 200, c.Request.Url.AbsolutePath == "/connect/token" ? "{\"access_token\":\"T\",\"expires_in\":3600}"
                : "[{\"inventoryNumber\":\"" + no + "\",\"description\":\"Rörböj\",\"status\":\"Active\",\"currentCost\":14.5," + Meta.Replace("2", "1") + "}]")))
            {
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", "connect.visma.com=" + api.Url);
                Assert.True(Create(new Config { ResourceType = 377, Company = Rnd.Next(100000, int.MaxValue), Parameter1 = api.Url + "API", Sync = DateTime.Now.AddDays(-1) }).Run().Changes);
            }
            // The description is expected to become the article's name.
            Assert.Equal("Rörböj", Melroro.Tests.Db.Scalar("select str_name from article where str_no = @p0", no));
        }

        [Fact]
        public void ExportLeavesCustomerUpdatesQueuedAndSkipsSupplierInvoiceChangesUnlessParameter17IsSet()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // Builds one queue row per object type for this company; customer rows use type 0 and
            // supplier invoice rows type 3.
            ZalsaLio.EntityFramework.ExternalSync queue(int type) => new ZalsaLio.EntityFramework.ExternalSync { int_company = company, int_objecttype = type, str_updateid = "C7", WriteBackId = "1", str_data = "<int_status>2</int_status>", int_attempts = 0, int_noretry = 0, time_created = DateTime.Now };
            ZalsaLio.EntityFramework.ExternalSync customer = queue(0), invoice = queue(3);
            // Both rows must be saved before the run so the export job finds them queued.
            using (var db = Db()) { db.ExternalSyncs.Add(customer); db.ExternalSyncs.Add(invoice); db.SaveChanges(); }
            var log = new List<string>();
            using (var api = new LocalServer(c => { lock (log) log.Add(c.Request.Url.PathAndQuery); }))
                Assert.True(Create(new Config { ResourceType = 376, Company = company, Parameter1 = api.Url + "API" }).Run().Changes);
            // No request reached the LocalServer: neither row leads to an API call.
            Assert.Empty(log);
            using (var db = Db())
            {
                // A null time_completed means the customer update is still queued.
                Assert.Null(db.ExternalSyncs.Single(x => x.id == customer.id).time_completed);
                var sent = db.ExternalSyncs.Single(x => x.id == invoice.id);
                Assert.NotNull(sent.time_completed);
                // The invoice row is completed with a debug note naming parameter 17 instead of
                // being sent.
                Assert.Contains("parameter 17 is not 1", sent.str_debugdata);
            }
        }
    }
}

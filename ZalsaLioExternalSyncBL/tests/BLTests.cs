/*
 * Each test drives a sync job through the program's real service container and database, but feeds
 * it canned HTTP answers. The class itself serves as the API client for the article test: Get
 * looks up the JSON stored under the endpoint's TopPath, and List and ListWithPaging reuse Get, so
 * paging is never exercised there. The other tests start a LocalServer and either redirect the API
 * host through MELRORO_HOSTS or set the session factory's BaseUrl. Each test then checks the rows
 * written for its random company number.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using Xunit;
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using ZalsaLio.ExternalSync.BL.Import.Articles;
using ZalsaLio.ExternalSync.BL.Import.CostBearers;

namespace ZalsaLio.ExternalSync.BL.Tests
{
    /// <summary>Jobs as the program's container joins them, against the database README's test command starts.
    /// The article import is fed below the HTTP call (this class answers each GET with the JSON for its path); the other
    /// imports reach a LocalServer through MELRORO_HOSTS (the API host is fixed in code); exports go through the SDK
    /// stand-in to a LocalServer.</summary>
    public class BLTests : IBjornLundenApiClient
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own company number, and
        /// every query below filters on it to keep runs apart.
        /// </summary>
        readonly int _company = Db.Random.Next(1000000, int.MaxValue);
        /// <summary>
        /// The dictionary indexer throws KeyNotFoundException for a missing path, so every endpoint
        /// the article import reads must be seeded first.
        /// </summary>
        readonly Dictionary<string, string> _api = new();

        public Task<T> Get<T>(Endpoint e) => Task.FromResult(JsonConvert.DeserializeObject<T>(_api[e.TopPath]));
        public Task<IEnumerable<T>> List<T>(Endpoint e) => Get<IEnumerable<T>>(e);
        public Task<IEnumerable<T>> ListWithPaging<T>(Endpoint e) => Get<IEnumerable<T>>(e);
        /// <summary>
        /// The write calls all throw, so the article test fails if the import tries to post or
        /// upload anything.
        /// </summary>
        public Task<T> Post<T>(string url, HttpContent request) => throw new NotSupportedException();
        public Task<T> Post<TRequest, T>(string url, TRequest request) => throw new NotSupportedException();
        public Task<T> Post<T>(string url) => throw new NotSupportedException();
        public Task<T> Upload<T>(string url, byte[] bytes, string fileName) => throw new NotSupportedException();

        /// <summary>
        /// The strategy picks the job through the factories' AppliesTo checks, so asserting on the
        /// result type tests that choice.
        /// </summary>
        static IExternalSync Create(ExternalSyncConfig config) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config);

        [Fact]
        public void ArticleImportStoresEachArticleWithTheCompanysRateForItsVatCode()
        {
            var config = new ExternalSyncConfig { ResourceType = 255, Company = _company };
            // A config with type 255 must resolve to ImportArticlesFactory's integration.
            Assert.IsType<ImportArticlesIntegration>(Create(config));
            _api["details"] = "{\"vatInfo\":{\"vat1percentage\":\"25\",\"vatLess\":false}}";
            // A1 uses vat code 1, which MapVat turns into the company's rate of 25 from details.
            // A2 uses code 9, which falls to MapVat's default of 0, and it has a blank account.
            _api["article"] = "[{\"id\":\"A1\",\"name\":\"Skruv\",\"costPrice\":2.5,\"vatCode\":\"1\",\"account\":\"3001\"},{\"id\":\"A2\",\"vatCode\":\"9\",\"account\":\" \"}]";

            // The integration is built by hand with this class as its client, so no HTTP is
            // involved.
            Assert.True(new ImportArticlesIntegration(new ImportArticlesConfig(config), this, ProgramServices.Services.Value.GetRequiredService<IImportedArticleService>()).Run().Changes);

            object Col(string no, string column) => Db.Scalar($"select {column} from imported_article where int_company = @p0 and str_no = @p1", _company, no);
            Assert.Equal(("Skruv", 2.5m, 25m, "3001"), (Col("A1", "str_name"), Convert.ToDecimal(Col("A1", "dec_pricebuy")), Convert.ToDecimal(Col("A1", "dec_vatpercent")), Col("A1", "str_salesaccount")));
            // A2 has no costPrice, so its price is 0; code 9 gives a rate of 0; and the account "
            // " must be stored as null.
            Assert.Equal((0m, 0m, null), (Convert.ToDecimal(Col("A2", "dec_pricebuy")), Convert.ToDecimal(Col("A2", "dec_vatpercent")), Col("A2", "str_salesaccount")));
        }

        /// <summary>A resync against an API that refuses each request (403, as for an unknown User-Key), or for customers
        /// lists none, keeps the company's imported rows. Type 0 is the cost-bearer import, which no config selects.</summary>
        [Theory]
        [InlineData(265, "imported_customer", 200)]
        [InlineData(265, "imported_customer", 403)]
        [InlineData(255, "imported_article", 403)]
        [InlineData(256, "imported_project", 403)]
        [InlineData(257, "imported_price", 403)]
        [InlineData(259, "imported_supplier", 403)]
        [InlineData(260, "imported_account", 403)]
        [InlineData(261, "imported_voucher", 403)]
        [InlineData(262, "imported_profitcentre", 403)]
        [InlineData(263, "imported_supplierinvoice", 403)]
        [InlineData(264, "imported_invoice", 403)]
        [InlineData(266, "imported_invoice_payment", 403)]
        [InlineData(267, "imported_supplierinvoice_payment", 403)]
        [InlineData(360, "imported_currency", 403)]
        [InlineData(0, "imported_profitcentre", 403)]
        public void ResyncKeepsTheImportedRowsWhenTheListFailsOrIsEmpty(int type, string table, int status)
        {
            // One row is seeded for the company first, so the check afterwards can tell whether
            // the run removed it or added to it.
            Db.Insert(table, "int_company,int_nodelete", _company, 0);
            using var api = new LocalServer(c =>
            {
                var token = c.Request.Url.AbsolutePath.EndsWith("/token");
                // Token requests always succeed, so the failure status only hits the data calls.
                LocalServer.Reply(c, token ? 200 : status, token ? "{\"access_token\":\"t\",\"expires_in\":3600}" : "[]");
            });
            Environment.SetEnvironmentVariable("MELRORO_HOSTS", "apigateway.blinfo.se=" + api.Url);
            // Status 2 makes Resync true, so FetchFrom is null in the configs that take it from
            // Resync. Parameter3 is the value the export test later sees in the User-Key header.
            var config = new ExternalSyncConfig { ResourceType = type, Company = _company, Status = 2, Parameter1 = "id", Parameter2 = "secret", Parameter3 = "pk" };
            // No factory applies to type 0, so the cost-bearer factory is taken from the
            // registered factories; Single also asserts that exactly one is registered.
            var job = type == 0 ? ProgramServices.Services.Value.GetServices<IExternalSyncFactory>().OfType<ImportCostBearersFactory>().Single().Create(config) : Create(config);

            // With status 200 the run must finish without throwing; with 403 it must throw.
            Assert.Equal(status != 200, Record.Exception(() => job.Run()) != null);
            // Exactly one row must be left, the seeded one.
            Assert.Equal(1, Convert.ToInt32(Db.Scalar($"select count(*) from {table} where int_company = @p0", _company)));
        }

        /// <summary>The job the strategy creates for the config, against a LocalServer standing in for the API host (token and
        /// bla-api/v1/sp/...): each reply is "path prefix|json"; "{c}" in a reply stands for the company.</summary>
        IExternalSyncResult RunOverHttp(int type, params string[] replies)
        {
            using var api = new LocalServer(c =>
            {
                var path = c.Request.Url.AbsolutePath;
                // Split with a limit of 2 keeps any later '|' inside the JSON. The first matching
                // prefix wins, so order matters where one prefix begins another, such as
                // "customerinvoice" and "customerinvoice/date".
                var reply = replies.Select(r => r.Split(new[] { '|' }, 2)).FirstOrDefault(r => path.StartsWith("/bla-api/v1/sp/" + r[0]));
                // Paths with no reply get "[]", which is why type 258 can run with no replies at
                // all.
                LocalServer.Reply(c, 200, path.EndsWith("/token") ? "{\"access_token\":\"t\",\"expires_in\":3600}" : reply?[1].Replace("{c}", _company.ToString()) ?? "[]");
            });
            Environment.SetEnvironmentVariable("MELRORO_HOSTS", "apigateway.blinfo.se=" + api.Url);
            // No Status is set here, and Sync is one day back, which gives the non-resync configs
            // a FetchFrom of yesterday.
            return Create(new ExternalSyncConfig { ResourceType = type, Company = _company, Parameter1 = "id", Parameter2 = "secret", Parameter3 = "pk", Sync = DateTime.Now.AddDays(-1) }).Run();
        }

        /// <summary>
        /// Count is the number of company rows expected in the table after the run, for the given
        /// replies.
        /// </summary>
        [Theory]
        [InlineData(256, "imported_project", 2, "project|[{\"id\":\"P1\",\"name\":\"Skola\"},{\"id\":\"P2\",\"name\":\"Hus\"}]")]
        [InlineData(257, "imported_price", 6, "article|[{\"id\":\"A1\",\"sellPrice1\":5,\"costPrice\":2}]")]
        [InlineData(258, "imported_pricelist", 6)]
        [InlineData(259, "imported_supplier", 2, "supplier|[{\"id\":\"L1\",\"name\":\"A\"},{\"id\":\"L2\",\"name\":\"B\"}]")]
        [InlineData(260, "imported_account", 2, "account|[{\"id\":\"1930\",\"name\":\"Bank\"},{\"id\":\"3001\",\"name\":\"Sales\"}]")]
        [InlineData(261, "imported_voucher", 2, "journal/entry/batch|{\"totalPages\":1,\"data\":[{\"journalId\":\"A\",\"journalEntryId\":1,\"journalEntryDate\":\"2025-03-01\",\"financialYearId\":\"2025\",\"ledgerEntries\":[{\"accountId\":\"4010\",\"amount\":10,\"projectId\":\"P1\"},{\"accountId\":\"1930\",\"amount\":-10,\"projectId\":\"P1\"}]}]}")]
        [InlineData(262, "imported_profitcentre", 2, "costcenter|[{\"id\":\"100\",\"name\":\"Service\"},{\"id\":\"200\",\"name\":\"Bygg\"}]")]
        [InlineData(263, "imported_supplierinvoice", 2, "supplierinvoice/date|[{\"consecutiveNumber\":1,\"journalId\":\"L\",\"journalEntryId\":31,\"journalEntryDate\":\"2025-03-01\"},{\"consecutiveNumber\":2,\"journalId\":\"L\",\"journalEntryId\":31,\"journalEntryDate\":\"2025-03-01\"},{\"consecutiveNumber\":3}]",
            "journal/verification/L/31/2025-03-01|{\"ledgerEntries\":[{\"accountId\":\"4010\",\"amount\":8,\"projectId\":\"P1\"},{\"accountId\":\"2440\",\"amount\":-8}]}")]
        [InlineData(264, "imported_invoice", 2, "customerinvoice/date|[{\"invoiceNumber\":\"5001\",\"orderNumber\":0,\"subLedgerEntries\":[{\"amount\":-10,\"projectId\":\"P1\"},{\"amount\":-3}]},{\"invoiceNumber\":\"5002\",\"orderNumber\":0,\"subLedgerEntries\":[{\"amount\":-5,\"projectId\":\"P2\"}]}]")]
        [InlineData(265, "imported_customer", 2, "customer|[{\"id\":\"K1\",\"name\":\"A\"},{\"id\":\"K2\",\"name\":\"B\"}]")]
        [InlineData(266, "imported_invoice_payment", 2, "customerinvoice|[{\"invoiceNumber\":\"5001\",\"orderNumber\":0,\"associatedCustomerPayments\":[{\"paymentDate\":\"2025-03-01\",\"amountInLocalCurrency\":5},{\"paymentDate\":\"2025-03-02\",\"amountInLocalCurrency\":5}]}]")]
        [InlineData(267, "imported_supplierinvoice_payment", 2, "supplierinvoice/batch|{\"totalPages\":1,\"data\":[{\"consecutiveNumber\":1,\"associatedPayments\":[{\"paymentDate\":\"2025-03-01\",\"amountInLocalCurrency\":5},{\"paymentDate\":\"2025-03-02\",\"amountInLocalCurrency\":5}]}]}")]
        [InlineData(360, "imported_currency", 2, "currency|[{\"id\":\"EUR\",\"buy\":11,\"sell\":12},{\"id\":\"USD\",\"buy\":10,\"sell\":11}]")]
        public void ImportStoresTheRecordsTheApiListsForTheCompany(int type, string table, int count, params string[] replies)
        {
            Assert.True(RunOverHttp(type, replies).Changes);
            Assert.Equal(count, Convert.ToInt32(Db.Scalar($"select count(*) from {table} where int_company = @p0", _company)));
        }

        [Fact]
        public void ImportsUnderOtherClientCredentialsEachSendTheirOwnToken()
        {
            var sent = new List<string>();
            using var api = new LocalServer(c =>
            {
                // Tokens are named after the client_id in the form body, so each credential set
                // can be traced in the Authorization headers.
                if (c.Request.Url.AbsolutePath.EndsWith("/token"))
                {
                    // Each client gets a token named after its client id.
                    var id = LocalServer.Body(c).Split('&').First(x => x.StartsWith("client_id=")).Substring("client_id=".Length);
                    LocalServer.Reply(c, 200, "{\"access_token\":\"t-" + id + "\",\"expires_in\":3600}");
                    return;
                }
                // The lock guards the list against handler calls running at the same time.
                lock (sent) sent.Add(c.Request.Headers["Authorization"]);
                LocalServer.Reply(c, 200, "[]");
            });
            Environment.SetEnvironmentVariable("MELRORO_HOSTS", "apigateway.blinfo.se=" + api.Url);
            // Both client ids contain the company number, so the tokens differ between test runs
            // too.
            foreach (var id in new[] { "a" + _company, "b" + _company })
                Create(new ExternalSyncConfig { ResourceType = 265, Company = _company, Parameter1 = id, Parameter2 = "secret", Parameter3 = "pk", Sync = DateTime.Now.AddDays(-1) }).Run();

            // Distinct keeps first-seen order, so the second job must send its own token rather
            // than reuse the first one's.
            Assert.Equal(new[] { "Bearer t-a" + _company, "Bearer t-b" + _company }, sent.Distinct());
        }

        [Fact]
        public void MelroroArticleImportStoresTheArticlesWithTheCompanysRate()
        {
            // "{c}" makes the article number "BL" plus the company, so the row in article is
            // unique; vat code 1 must again give 25.
            Assert.True(RunOverHttp(283, "details|{\"vatInfo\":{\"vat1percentage\":\"25\"}}", "article|[{\"id\":\"BL{c}\",\"name\":\"Skruv\",\"vatCode\":\"1\"}]").Changes);
            Assert.Equal(25m, Convert.ToDecimal(Db.Scalar("select dec_vatpercent from article where str_no = @p0", "BL" + _company)));
        }

        [Fact]
        public void ReadBackWritesTheInvoiceNumberOfTheExportedOrderToThePreInvoice()
        {
            var preinvoice = Db.Insert("preinvoice", "str_assigner", "Kund");
            // The queued row points to the preinvoice through its write-back id and carries 4711
            // as its read-back value.
            Db.Insert("external_sync", "int_company,int_objecttype,str_data,[int_writebackid ],int_readback,time_created", _company, 2, "<str_no>K1</str_no>", preinvoice.ToString(), 4711, DateTime.Now);
            // The invoice's orderNumber 4711 matches that read-back value, so its number 5009 must
            // end up on the preinvoice.
            Assert.True(RunOverHttp(286, "customerinvoice/date|[{\"invoiceNumber\":\"5009\",\"orderNumber\":4711}]").Changes);
            Assert.Equal(5009, Convert.ToInt32(Db.Scalar("select int_documentno from preinvoice where id = @p0", preinvoice)));
        }

        [Fact]
        public void ExportSendsQueuedCustomersThroughTheSdkAndHoldsBackARejectedSupplier()
        {
            var log = new List<string>();
            using var api = new LocalServer(c =>
            {
                var path = c.Request.Url.AbsolutePath;
                // Each request is logged as method, path, User-Key header and body, which the
                // assertions below match as text.
                lock (log) log.Add($"{c.Request.HttpMethod} {path} {c.Request.Headers["User-Key"]} {LocalServer.Body(c)}");
                LocalServer.Reply(c, 200, path.EndsWith("token") ? "{\"access_token\":\"t\"}" : path.EndsWith("clients") ? "[{\"publicKey\":\"pk\"}]" : "{\"id\":\"K1\"}");
            });
            // The export goes through the SDK session, whose base URL is set directly, not through
            // MELRORO_HOSTS.
            BlInfoApiWrapper.SessionFactory.BaseUrl = api.Url.TrimEnd('/');
            int Row(ExternalSyncObjectType type, string data, string updateId = null) => Db.Insert("external_sync", "int_company,int_objecttype,str_data,str_updateid", _company, (int)type, data, updateId);
            // A customer with no number and no update id must be created by POST; the one with
            // update id K7 must be updated by PUT to customer/K7.
            var created = Row(ExternalSyncObjectType.Customer, "<str_assigner>Acme</str_assigner><str_pricelist>3</str_pricelist>");
            var updated = Row(ExternalSyncObjectType.Customer, "<str_no>K7</str_no><str_assigner>Acme AB</str_assigner>", "K7");
            var rejected = Row(ExternalSyncObjectType.Supplier, "<str_number>123456789</str_number>");

            Create(new ExternalSyncConfig { ResourceType = 282, Company = _company, Parameter1 = "id", Parameter2 = "secret", Parameter3 = "pk" }).Run();

            object Col(int id, string column) => Db.Scalar($"select {column} from external_sync where id = @p0", id);
            // The created row takes "K1", the id from the POST reply, as its update id. Both
            // customers complete; the supplier does not.
            Assert.Equal(("K1", true, true, false), (Col(created, "str_updateid"), Col(created, "time_completed") != null, Col(updated, "time_completed") != null, Col(rejected, "time_completed") != null));
            Assert.NotNull(Col(rejected, "str_error"));
            Assert.Contains(log, l => l.StartsWith("POST /bla-api/v1/sp/customer pk {") && l.Contains("\"name\":\"Acme\",") && l.Contains("\"pricelist\":3"));
            Assert.Contains("PUT /bla-api/v1/sp/customer/K7 pk {\"id\":\"K7\",\"name\":\"Acme AB\"}", log);
            // The rejected supplier is held back before any request, so no supplier path appears
            // in the log.
            Assert.DoesNotContain(log, l => l.Contains("sp/supplier"));
        }
    }
}

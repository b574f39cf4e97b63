/*
 * Tests that save a sync config pointing at a loopback fake of the CRM API, run it through
 * SyncHandler, and then check the rows written to a real SQL Server database named by
 * MELRORO_TEST_SQL. Each test picks a random company number and random product or order ids, so
 * its rows stay apart from those of other tests. Two tests call static matching and truncating
 * helpers directly, without any server.
 */
using System;
using Melroro.Tests;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Xunit;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Upsales.Enums;
using ZalsaLio.ExternalSync.Upsales.Import;

namespace ZalsaLio.ExternalSync.Upsales.Tests
{
    /// <summary>Stands in for the CRM's REST API (and ZalsaLioValbeTraIntegrationHelpe's file API) on a loopback port; reply null answers 404.</summary>
    sealed class FakeApi : IDisposable
    {
        readonly LocalServer _server;
        public string Url => _server.Url;
        public readonly List<string> Requests = new List<string>();

        public FakeApi(Func<HttpListenerRequest, string> reply) => _server = new LocalServer(c =>
        {
            string body;
            // The lock lets the test read a consistent Requests list, because callbacks that
            // overlap cannot interleave their entries or their calls to reply.
            lock (Requests) { Requests.Add(c.Request.HttpMethod + " " + c.Request.Url.PathAndQuery); body = reply(c.Request); }
            // A null body becomes a 404 with an empty body, so any path the test does not expect
            // fails visibly in the import.
            LocalServer.Reply(c, body == null ? 404 : 200, body ?? "");
        });

        public void Dispose() => _server.Dispose();
    }

    public class UpsalesTests
    {
        static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");
        /// <summary>
        /// A missing variable only throws when a context is opened, not when the class loads.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(Dsn ?? throw new Exception("MELRORO_TEST_SQL is not set"));
        static readonly Random Rnd = new Random();

        /// <summary>Saves a config of the given type whose base URLs point at api, runs SyncHandler on it and returns it as stored.</summary>
        static ExternalSyncConfig Run(int type, int company, FakeApi api)
        {
            // Parameters 1, 4 and 5 all point at the fake server, so every base URL the handler
            // reads lands on it. The token "tok" is what the first test checks in the query
            // string.
            var c = new ExternalSyncConfig { int_company = company, int_resourcetype = type, str_parameter1 = api.Url, str_parameter2 = "tok", str_parameter4 = api.Url,
                str_parameter5 = api.Url, str_parameter6 = "user", str_parameter9 = "pw", str_parameter7 = "", str_parameter11 = "0" };
            using (var db = Db()) { db.ExternalSyncConfigs.Add(c); db.SaveChanges(); }
            SyncHandler.Run(Dsn, c);
            // The config is read back through a fresh context, so time_sync and str_syncerror show
            // what the handler stored rather than the object passed in.
            using (var db = Db()) return db.ExternalSyncConfigs.Single(x => x.id == c.id);
        }

        /// <summary>
        /// The reply holds one product per page, and total sets how many the paging loop expects.
        /// For example, total 2 makes a second request with offset 1.
        /// </summary>
        static string Products(int id, int total = 1) => "{\"data\":[{\"id\":" + id + ",\"name\":\"P" + id + "\",\"listPrice\":12.5,\"category\":{\"id\":3}}],\"metadata\":{\"total\":" + total + "}}";

        [Fact]
        public void ArticleImportWritesActiveProductsAsImportedArticles()
        {
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next();
            // The reply only succeeds when the path, the token and active=1 all match. Any other
            // request gets a 404.
            using (var api = new FakeApi(r => r.Url.AbsolutePath == "/products/" && r.QueryString["token"] == "tok" && r.QueryString["active"] == "1" ? Products(id) : null))
            {
                Assert.NotNull(Run(208, company, api).time_sync);
                using (var db = Db())
                    Assert.Equal("P" + id, db.imported_article.Single(x => x.int_company == company && x.str_no == id.ToString()).str_name);
            }
        }

        [Fact]
        public void MelroroArticleImportAddsArticlesAndLinksThemToTheCompany()
        {
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next();
            using (var api = new FakeApi(r => r.Url.AbsolutePath == "/products/" ? Products(id) : null))
            {
                Assert.NotNull(Run(211, company, api).time_sync);
                using (var db = Db())
                {
                    var article = db.article.Single(x => x.str_no == id.ToString());
                    // The listPrice 12.5 from the reply is cast to decimal when the article is
                    // created, so it is stored as 12.5m.
                    Assert.Equal(12.5m, article.dec_price);
                    Assert.True(db.article_imported_link.Any(x => x.int_company == company && x.int_article == article.id));
                }
            }
        }

        [Fact]
        public void BothArticleImportsFetchEveryPageOfProducts()
        {
            // The upper bound keeps id + 1 from overflowing.
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next(1, int.MaxValue - 1);
            // The page is chosen by offset: offset 0 gives product id and offset 1 gives product
            // id + 1, both with total 2. After the second page the count reaches 2 and paging
            // stops, so product id + 1 only exists if the second page was fetched.
            using (var api = new FakeApi(r => Products(id + int.Parse(r.QueryString["offset"] ?? "0"), 2)))
            {
                Run(208, company, api);
                Run(211, company, api);
                using (var db = Db())
                    Assert.Equal((1, 1), (db.imported_article.Count(x => x.int_company == company && x.str_no == (id + 1).ToString()), db.article.Count(x => x.str_no == (id + 1).ToString())));
            }
        }

        [Fact]
        public void CustomerImportPrefersTheOrgFieldAndTheInvoiceAddress()
        {
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next();
            // Both orgNo "1" and a custom field with another number are present, as are a Mail and
            // an Invoice address. The assertions fix which of each wins.
            var json = "{\"data\":[{\"id\":" + id + ",\"name\":\"A\",\"orgNo\":\"1\",\"custom\":[{\"fieldId\":1,\"value\":\"556677-8899\"}],"
                + "\"addresses\":[{\"type\":\"Mail\",\"address\":\"m\"},{\"type\":\"Invoice\",\"address\":\"Street 1\",\"city\":\"Town\"}]}],\"metadata\":{\"total\":1,\"limit\":100,\"offset\":0}}";
            // Only offset 0 is answered. Any further page request gets a 404, which would record a
            // sync error.
            using (var api = new FakeApi(r => r.Url.AbsolutePath == "/accounts/" && r.QueryString["offset"] == "0" ? json : null))
            {
                Assert.NotNull(Run(216, company, api).time_sync);
                using (var db = Db())
                {
                    var c = db.imported_customer.Single(x => x.int_company == company && x.str_no == id.ToString());
                    Assert.Equal("556677-8899", c.str_corporateno);
                    Assert.Equal("Street 1", c.str_invoice_address1);
                }
            }
        }

        [Fact]
        public void ProjectAndOrderImportCreatesProjectWorkorderLinesSyncEntryAndCopiesFiles()
        {
            int company = Rnd.Next(100000, int.MaxValue), order = Rnd.Next(), client = Rnd.Next();
            // The ProjectPrefix3 field "310 x" is expected to become project number 310, and the
            // single order row with quantity 2 is expected to become one manual pre-invoice line.
            var orders = "{\"data\":[{\"id\":" + order + ",\"description\":\"D\",\"date\":\"2026-03-01\",\"user\":{\"name\":\"U\"},\"client\":{\"id\":" + client + ",\"name\":\"Client\"},"
                + "\"custom\":[{\"fieldId\":" + (int)CustomFieldType.ProjectPrefix3 + ",\"value\":\"310 x\"}],\"orderRow\":[{\"productId\":9,\"quantity\":2,\"price\":10,\"product\":{\"name\":\"Row\"}}]}]}";
            // Each branch answers one step of the run: the orders, the client lookup by id, the
            // file list, the file download, a bearer token, and the upload POST. Anything else
            // gets a 404.
            using (var api = new FakeApi(r =>
                r.Url.AbsolutePath == "/orders/" ? orders
                : r.Url.AbsolutePath == "/accounts/" && r.QueryString["id"] == client.ToString() ? "{\"data\":[{\"id\":" + client + ",\"phone\":\"555\"}]}"
                : r.Url.AbsolutePath == "/files/" ? "{\"data\":[{\"id\":5,\"filename\":\"a.txt\",\"mimetype\":\"text/plain\"}]}"
                : r.Url.AbsolutePath == "/resources/download/internal/5" ? "hello"
                : r.Url.AbsolutePath == "/Authentication/token" ? "{\"token_type\":\"Bearer\",\"access_token\":\"x\",\"expires_in\":3600}"
                : r.HttpMethod == "POST" && r.Url.AbsolutePath.EndsWith("/files/filer") ? "ok" : null))
            {
                var cfg = Run(210, company, api);
                Assert.Null(cfg.str_syncerror);
                Assert.NotNull(cfg.time_sync);
                using (var db = Db())
                {
                    var project = db.project.Single(x => x.int_company == company);
                    Assert.Equal(310, project.int_project1);
                    var wo = db.Workorder.Single(x => x.CompanyId == company);
                    Assert.Equal(order.ToString(), wo.ExternalReference);
                    Assert.Equal("555", wo.BuyerPhone);
                    Assert.Equal(2m, db.preinvoice_line_manual.Single(x => x.int_workorder == wo.Id).dec_quantity);
                    // This only checks that the stored sync data contains markup. Its exact
                    // content is not checked.
                    Assert.Contains("<", db.ExternalSyncs.Single(x => x.int_company == company && x.WriteBackId == project.id.ToString()).str_data);
                    // Requests are recorded as method plus path and query, so this exact string
                    // proves the upload went to the new project's id.
                    Assert.Contains($"POST /project/{project.id}/files/filer", api.Requests);
                }
            }
        }

        [Fact]
        public void OfficeMatcherResolvesAliasesThenNamesInTheInput()
        {
            var offices = new[] { new office { id = 1, str_name = "Oslo" }, new office { id = 2, str_name = "Bergen" } };
            // The alias spec maps the office name Bergen to the aliases BG and West.
            var m = OfficeMatcher.Create("Bergen=BG,West", offices);
            // "west" matches the alias West despite its case.
            Assert.Equal(2, m.FindOfficeId("west"));
            // No alias matches "Service oslo", so the match comes from the office name Oslo found
            // inside the input.
            Assert.Equal(1, m.FindOfficeId("Service oslo"));
            Assert.Null(m.FindOfficeId("Trondheim"));
        }

        [Fact]
        public void TruncateDescriptionKeepsANumberSuffixWhole()
        {
            // The input is 54 characters plus "- 1234", 60 in all. The first result keeps 44 of
            // them and the whole "- 1234" suffix, giving 50 characters. The second suffix is not a
            // "- digits" suffix, so it is cut plainly at 50.
            var head = new string('a', 54);
            Assert.Equal(new string('a', 44) + "- 1234", ProjectAndOrder.TruncateDescription(head + "- 1234"));
            Assert.Equal(new string('a', 50), ProjectAndOrder.TruncateDescription(head + "-x1234"));
        }
    }
}

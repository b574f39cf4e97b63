/*
 * Tests the KlarPris wholesaler import. The first test runs the job through the container's
 * strategy with a type 384 config. Its LocalServer answers one wholesaler, and the test checks
 * that two runs store it only once. The second test calls KlarPrisApiClient directly and checks
 * the query string that Endpoint builds from its settings.
 */
using System;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.KlarPris.Tests
{
    public class KlarPrisTests
    {
        /// <summary>The container's strategy picks the factory for the config, as the program's sync loop does; a LocalServer
        /// stands in for the price database's API.</summary>
        [Fact]
        public void WholesalerImportAddsEachWholesalerOnceAsArticleSupplierAndCategory()
        {
            var strategy = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>();
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // The import links its rows to these two properties, and the test later reads
                // their names by id, so both must exist first.
                foreach (var name in new[] { "article_supplier", "article_category" }.Where(n => !db.object_property.Any(x => x.str_name == n)))
                    db.object_property.Add(new object_property { str_name = name });
                db.SaveChanges();
            }
            var id = new Random().Next(100000, int.MaxValue);
            // Answers 200 only when the path and the decoded key and token match, which shows that
            // "k&1" was escaped rather than split at the "&". Any other request gets 404.
            using (var api = new LocalServer(c => LocalServer.Reply(c, c.Request.Url.AbsolutePath == "/api/GetCustomerWholesalers" && c.Request.QueryString["apikey"] == "k&1" && c.Request.QueryString["token"] == "t"
                ? 200 : 404, "[{\"Id\":" + id + ",\"Name\":\"W" + id + "\"}]")))
            {
                // Parameter1 ends in "api/" because the top path is appended with no separator,
                // giving /api/GetCustomerWholesalers.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 384, Parameter1 = api.Url + "api/", Parameter2 = "k&1", Parameter3 = "t" };
                Assert.True(strategy.Create(config).Run().Changes);
                // The second run finds the wholesaler already stored and reports no changes.
                Assert.False(strategy.Create(config).Run().Changes);
            }
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var rows = db.object_value.Where(x => x.str_parameter == "supplieridentification=" + id).ToList();
                // Exactly one row is expected per property, named after the wholesaler.
                Assert.Equal(new[] { "article_category", "article_supplier" }, rows.Select(r => db.object_property.First(p => p.id == r.int_property).str_name).OrderBy(n => n));
                Assert.All(rows, r => Assert.Equal("W" + id, r.str_name));
            }
        }

        /// <summary>Page, page size, wholesalers and account set on the endpoint go into the wholesaler request's query.</summary>
        [Fact]
        public void WholesalerRequestSendsTheEndpointsPageWholesalersAndAccount()
        {
            string query = null;
            using (var api = new LocalServer(c => { query = c.Request.Url.Query; LocalServer.Reply(c, 200, "[]"); }))
            {
                var endpoint = new ApiClient.Endpoint(api.Url + "api/", "GetCustomerWholesalers", "k", "t") { Page = 2, PageSize = 50, Wholesalers = new[] { "7", "9" }, AccountId = 3 };
                new ApiClient.KlarPrisApiClient().GetCustomerWholesalers(endpoint).GetAwaiter().GetResult();
            }
            // Parameters follow the order Endpoint adds them, searchText is always sent empty, and
            // each wholesaler is sent as its own parameter.
            Assert.Equal("?apikey=k&token=t&searchText=&page=2&pageSize=50&wholesalers=7&wholesalers=9&accountId=3", query);
        }
    }
}

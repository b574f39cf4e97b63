/*
 * Runs the price-database import end to end. Each test seeds supplier and category rows keyed to a
 * random wholesaler id and writes confirmation XML files into a temporary folder. It then resolves
 * the importer through the program's container and runs it against a local server that imitates
 * the wholesaler and product search endpoints. The checks cover the stored note, its line, the
 * article, and where each file ends up. A last test checks the query string that KlarPrisApiClient
 * builds from an Endpoint.
 */
using System;
using System.IO;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Zenvatra.Tests
{
    public class ZenvatraTests
    {
        /// <summary>
        /// Returns the id of the object_property with this name, inserting and saving it first when
        /// missing. This keeps repeated runs on a shared database from creating duplicates.
        /// </summary>
        static int Property(Entities db, string name)
        {
            if (!db.object_property.Any(x => x.str_name == name)) { db.object_property.Add(new object_property { str_name = name }); db.SaveChanges(); }
            return db.object_property.First(x => x.str_name == name).id;
        }

        /// <summary>The container's strategy picks the factory for the config, as the program's sync loop does; a LocalServer
        /// stands in for the price database's API and a temporary folder holds the wholesaler's files.</summary>
        [Fact]
        public void EdiImportStoresTheNoteAndItsArticlesMovesTheFileAndLeavesAnUnreadableOne()
        {
            var strategy = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>();
            var rnd = new Random();
            // Random ids keep one run's rows from matching another run's. The article and order
            // numbers are derived from the wholesaler id, so they are unique too.
            int company = rnd.Next(100000, int.MaxValue), wholesaler = rnd.Next(100000, int.MaxValue), supplierNo = rnd.Next(100000, int.MaxValue), categoryNo = rnd.Next(100000, int.MaxValue);
            string article = "A" + wholesaler, order = "O" + wholesaler;
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // Both the supplier row and the category row carry the wholesaler id in their
                // parameter. The assertions expect the note and the article to be tied to exactly
                // these rows.
                foreach (var (property, no) in new[] { ("article_supplier", supplierNo), ("article_category", categoryNo) })
                    db.object_value.Add(new object_value { int_property = Property(db, property), int_no = no, str_name = "Grossist " + no, str_parameter = "supplieridentification=" + wholesaler });
                db.SaveChanges();
            }
            var folder = Path.Combine(Path.GetTempPath(), "h055-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            // An unclosed root makes this file unreadable. The test expects it to be left where it
            // is.
            File.WriteAllText(Path.Combine(folder, "bad.xml"), "<BEKRAFTELSE>");
            // One line with quantity 2 and a net price of -12.50. The assertions expect the line's
            // buy price to be 12.5, without the sign.
            File.WriteAllText(Path.Combine(folder, "note.xml"), "<BEKRAFTELSE><BEKRAFTELSEHUVUD><H_Bekraftelsedatum>2026-03-01</H_Bekraftelsedatum><H_S_Namn>Grossisten AB</H_S_Namn>"
                + "<H_K_Identitet>c1</H_K_Identitet><H_Bekraftelsenr>" + order + "</H_Bekraftelsenr></BEKRAFTELSEHUVUD><BEKRAFTELSERAD><R_Kvantitet>2</R_Kvantitet>"
                + "<R_Nettopris>-12.50</R_Nettopris><R_Beskrivning1>Rör</R_Beskrivning1><R_Artikelnr_Saljarens>" + article + "</R_Artikelnr_Saljarens><R_Enhet>ST</R_Enhet></BEKRAFTELSERAD></BEKRAFTELSE>");
            // The server answers 403 unless apikey is k and token is t. The wholesaler call
            // returns the seeded wholesaler. A search for the seeded article returns list price 20
            // and price 12, and any other search returns an empty list.
            using (var api = new LocalServer(c =>
            {
                var q = c.Request.QueryString;
                var ok = q["apikey"] == "k" && q["token"] == "t";
                LocalServer.Reply(c, ok ? 200 : 403, c.Request.Url.AbsolutePath == "/api/GetCustomerWholesalers" ? "[{\"Id\":" + wholesaler + ",\"Name\":\"Grossist\"}]"
                    : q["searchText"] == article ? "[{\"Number\":\"" + article + "\",\"Description\":\"Rör 15\",\"Prices\":[{\"WholesalerId\":" + wholesaler + ",\"ListPrice\":20,\"Price\":12}]}]" : "[]");
            }))
            {
                // Parameter9 and Parameter10 carry the token and key the server checks.
                // Parameter11 adds "api/" to the root so requests reach /api/... paths, and
                // Parameter2 is the folder being read.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 387, Company = company, Parameter1 = "C1", Parameter2 = folder,
                    Parameter9 = "t", Parameter10 = "k", Parameter11 = api.Url + "api/" };
                Assert.True(strategy.Create(config).Run().Changes);
            }
            // Only the unreadable file stays at the top level, and the imported note sits in the
            // history subfolder.
            Assert.Equal(new[] { "bad.xml" }, Directory.GetFiles(folder).Select(Path.GetFileName));
            Assert.Single(Directory.GetFiles(Path.Combine(folder, "history")));
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var note = db.edinote.Single(x => x.int_company == company);
                Assert.Equal((order, supplierNo), (note.str_ordernumber, note.int_supplier));
                var line = db.edinote_line.Single(x => x.int_edinote == note.id);
                Assert.Equal((article, 2m, 12.5m), (line.str_article_no, line.dec_quantity, line.dec_pricebuy));
                var a = db.article.Single(x => x.str_no == article);
                // The article's prices come from the search reply (list price 20, price 12), not
                // from the note's 12.50.
                Assert.Equal((supplierNo, categoryNo, 20m, 12m), (a.int_supplier, a.int_category, a.dec_price, a.dec_pricebuy));
            }
            // This runs only when every assertion passes, so a failing run leaves the folder
            // behind.
            Directory.Delete(folder, true);
        }

        /// <summary>A supplier and a category named with fewer than four characters match the note's supplier on their whole name.</summary>
        [Fact]
        public void EdiImportMatchesSupplierAndCategoryNamesShorterThanFourCharacters()
        {
            var strategy = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>();
            var rnd = new Random();
            int company = rnd.Next(100000, int.MaxValue), wholesaler = rnd.Next(100000, int.MaxValue), supplierNo = rnd.Next(100000, int.MaxValue), categoryNo = rnd.Next(100000, int.MaxValue);
            string article = "A" + wholesaler;
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                foreach (var (property, no) in new[] { ("article_supplier", supplierNo), ("article_category", categoryNo) })
                    db.object_value.Add(new object_value { int_property = Property(db, property), int_no = no, str_name = "VVS", str_parameter = "supplieridentification=" + wholesaler });
                db.SaveChanges();
            }
            var folder = Path.Combine(Path.GetTempPath(), "h055-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "note.xml"), "<BEKRAFTELSE><BEKRAFTELSEHUVUD><H_Bekraftelsedatum>2026-03-01</H_Bekraftelsedatum><H_S_Namn>VVS-huset AB</H_S_Namn><H_K_Identitet>c1</H_K_Identitet><H_Bekraftelsenr>O" + wholesaler
                + "</H_Bekraftelsenr></BEKRAFTELSEHUVUD><BEKRAFTELSERAD><R_Kvantitet>1</R_Kvantitet><R_Nettopris>5</R_Nettopris><R_Artikelnr_Saljarens>" + article + "</R_Artikelnr_Saljarens></BEKRAFTELSERAD></BEKRAFTELSE>");
            // Unlike the first test, this server checks no key or token and returns the same
            // product for any search.
            using (var api = new LocalServer(c => LocalServer.Reply(c, 200, c.Request.Url.AbsolutePath == "/api/GetCustomerWholesalers" ? "[{\"Id\":" + wholesaler + ",\"Name\":\"VVS\"}]"
                : "[{\"Number\":\"" + article + "\",\"Description\":\"Rör\",\"Prices\":[{\"WholesalerId\":" + wholesaler + ",\"ListPrice\":8,\"Price\":5}]}]")))
            {
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 387, Company = company, Parameter1 = "C1", Parameter2 = folder,
                    Parameter9 = "t", Parameter10 = "k", Parameter11 = api.Url + "api/" };
                Assert.True(strategy.Create(config).Run().Changes);
            }
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                Assert.Equal(supplierNo, db.edinote.Single(x => x.int_company == company).int_supplier);
                var a = db.article.Single(x => x.str_no == article);
                Assert.Equal((supplierNo, categoryNo), (a.int_supplier, a.int_category));
            }
            Directory.Delete(folder, true);
        }

        /// <summary>Page, page size, wholesalers and account set on the endpoint go into the product search's query.</summary>
        [Fact]
        public void ProductSearchSendsTheEndpointsPageWholesalersAndAccount()
        {
            string query = null;
            // The handler stores the raw query of the last request, including its leading question
            // mark.
            using (var api = new LocalServer(c => { query = c.Request.Url.Query; LocalServer.Reply(c, 200, "[]"); }))
            {
                // TopPath is appended to the root path, so the request goes to
                // /api/SearchProducts.
                var endpoint = new ApiClient.Endpoint(api.Url + "api/", "SearchProducts", "k", "t") { SearchText = "R1", Page = 2, PageSize = 50, Wholesalers = new[] { "7", "9" }, AccountId = 3 };
                new ApiClient.KlarPrisApiClient().SearchProducts(endpoint).GetAwaiter().GetResult();
            }
            // The order is fixed by BuildUri: key, token and search text, then page, page size,
            // one wholesalers entry per id, and account id.
            Assert.Equal("?apikey=k&token=t&searchText=R1&page=2&pageSize=50&wholesalers=7&wholesalers=9&accountId=3", query);
        }
    }
}

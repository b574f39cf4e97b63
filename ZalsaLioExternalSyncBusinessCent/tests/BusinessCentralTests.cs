/*
 * End-to-end tests for the Business Central sync jobs. Each test starts a LocalServer that answers
 * with canned JSON and builds an ExternalSyncConfig that points at it. It runs the import or
 * export made by a factory or by the program's IExternalSyncStrategy, then checks both the HTTP
 * traffic and the rows written for a random company id. The random company keeps rows from other
 * runs out of the counts. _request holds only the last call, so tests that make several calls
 * collect them in a list of their own.
 */
using System;
using System.Collections.Generic;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Export;
using ZalsaLio.ExternalSync.BusinessCentral.Export.Projects;
using ZalsaLio.ExternalSync.BusinessCentral.Import.Projects;
using ZalsaLio.Infrastructure.ExternalSync;
using ZalsaLio.Infrastructure.ImportedProject;
using ZalsaLio.Services.ImportedProject;

namespace ZalsaLio.ExternalSync.BusinessCentral.Tests
{
    /// <summary>A loopback server stands in for Business Central at the config's Parameter1; rows go to the test database.</summary>
    public class BusinessCentralTests
    {
        /// <summary>
        /// Repositories built by hand in these tests use this connection string, so they write to
        /// the same database that Db reads back from.
        /// </summary>
        static readonly SystemOptions Options = new SystemOptions { DatabaseConnectionString = Db.Dsn };
        /// <summary>
        /// An instance field, so xUnit gives each test its own random company; every row check
        /// filters on int_company with this value.
        /// </summary>
        readonly int _company = Db.Random.Next(1000000, int.MaxValue);
        /// <summary>
        /// Overwritten by each request, so after a run it shows only the last call the server
        /// received.
        /// </summary>
        string _request;

        /// <summary>
        /// Joins method, unescaped URL, Authorization header and body with spaces, then replies
        /// 200. A GET with no body therefore ends in a trailing space, as the expected string in
        /// the project test shows.
        /// </summary>
        LocalServer Api(string reply) => new LocalServer(c =>
        {
            _request = $"{c.Request.HttpMethod} {Uri.UnescapeDataString(c.Request.RawUrl)} {c.Request.Headers["Authorization"]} {LocalServer.Body(c)}";
            LocalServer.Reply(c, 200, reply);
        });

        /// <summary>
        /// Parameter1 is the server URL plus "bc", so every expected path starts with /bc.
        /// Parameter2 and Parameter3 with BasicAuth in Parameter4 produce the Basic header that the
        /// tests expect.
        /// </summary>
        ExternalSyncConfig Config(int type, LocalServer api) => new ExternalSyncConfig
            { ResourceType = type, Company = _company, Parameter1 = api.Url + "bc", Parameter2 = "u", Parameter3 = "p", Parameter4 = "BasicAuth" };

        [Fact]
        public void ProjectImportStoresTheProjectsChangedSinceTheLastSync()
        {
            using var api = Api("{\"value\":[{\"str_code_of_project\":\"P1\",\"str_name\":\"Site\",\"int_closed\":true,\"guid_id\":\"902a5742-06b1-ee11-8445-00155dbac435\"}]}");
            var config = Config(337, api);
            // A fixed UTC Sync makes the fetch-from time known, so the whole filter URL can be
            // asserted: 2025-01-02 03:04:05 appears as 2025-01-02T03:04:05.00Z.
            config.Sync = new DateTime(2025, 1, 2, 3, 4, 5, DateTimeKind.Utc);
            // Built directly rather than through the strategy, so AppliesTo can be checked for
            // type 337 on its own.
            var factory = new ImportProjectsFactory(new ImportedProjectService(new ImportedProjectRepository(Options)));
            Assert.True(factory.AppliesTo(config));
            Assert.True(factory.Create(config).Run().Changes);
            // One GET with Basic auth and an empty body, filtered on systemModifiedAt being after
            // the last sync.
            Assert.Equal("GET /bc/projects?$filter=systemModifiedAt gt 2025-01-02T03:04:05.00Z Basic dTpw ", _request);
            // The API's int_closed true is stored as 1, read back joined to the name: "Site 1".
            Assert.Equal("Site 1", Db.Scalar("select str_name + ' ' + cast(int_closed as varchar) from imported_project where int_company = @p0 and str_code_of_project = 'P1'", _company));
        }

        /// <summary>
        /// Resolves the job through the program's service provider and its IExternalSyncStrategy
        /// instead of a hand-built factory.
        /// </summary>
        static IExternalSync Create(ExternalSyncConfig config) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config);

        /// <summary>Each import as the program's strategy creates it, against a server answering its entity set with two
        /// records: both are stored for the company.</summary>
        [Theory]
        [InlineData(328, "chartOfAccounts", "{\"str_number\":\"193{0}\",\"str_text\":\"Bank\"}", "imported_account", null)]
        [InlineData(329, "dimensions", "{\"str_dimension\":\"KST\",\"str_code\":\"10{0}\",\"str_name\":\"Service\"}", "imported_profitcentre", "KST")]
        [InlineData(330, "currencies", "{\"str_code\":\"EU{0}\"}", "imported_currency", null)]
        [InlineData(331, "customerPayments", "{\"dec_sum\":100,\"int_documentno\":50{0},\"time_payment_date\":\"2025-03-01\"}", "imported_invoice_payment", null)]
        [InlineData(332, "customers", "{\"str_no\":\"C{0}\",\"str_invoice_name\":\"Kund\"}", "imported_customer", null)]
        [InlineData(333, "items", "{\"str_no\":\"I{0}\",\"str_name\":\"Kabel\",\"dec_pricebuy\":2.5}", "imported_article", null)]
        [InlineData(334, "itemReferences", "{\"str_article_no\":\"I{0}\",\"str_alias\":\"E{0}\"}", "imported_article_alias", null)]
        [InlineData(335, "purchaseInvoices", "{\"int_documentno\":20{0},\"str_suppliername\":\"Ahlsell\",\"dec_sum\":80,\"str_project\":\"P1\"}", "imported_supplierinvoice", null)]
        [InlineData(338, "vendorPayments", "{\"entryNo\":{0},\"dec_sum\":80,\"int_documentno\":20{0},\"time_payment_date\":\"2025-03-01\"}", "imported_supplierinvoice_payment", null)]
        [InlineData(343, "priceLists", "{\"str_no\":\"L{0}\",\"str_name\":\"Lista\"}", "imported_pricelist", null)]
        [InlineData(344, "prices", "{\"str_no\":\"I{0}\",\"str_sales_type\":\"Customer Price Group\",\"str_pricelist\":\"A\",\"date_start\":\"2025-01-01\",\"dec_price\":9}", "imported_price", "Customer Price Group")]
        [InlineData(344, "prices", "{\"str_no\":\"I{0}\",\"str_sales_type\":\"Customer Price Group\",\"str_pricelist\":\"A\",\"date_start\":\"2025-01-01\",\"minimumQuantity\":1.0,\"dec_price\":9}", "imported_price", "Customer Price Group")]
        [InlineData(345, "prices", "{\"str_no\":\"I{0}\",\"str_sales_type\":\"Customer Disc. Group\",\"str_pricelist\":\"B\",\"date_start\":\"2025-01-01\",\"dec_price\":9}", "imported_discount", "Customer Disc. Group")]
        public void ImportStoresEveryRecordOfItsEntitySet(int type, string set, string record, string table, string parameter5)
        {
            // The template's {0} becomes 1 and then 2, giving two distinct records; for type 332
            // that is customers C1 and C2.
            using var api = Api("{\"value\":[" + record.Replace("{0}", "1") + "," + record.Replace("{0}", "2") + "]}");
            var config = Config(type, api);
            // Null for most types. For 344 it is "Customer Price Group", which ImportPricesConfig
            // turns into a one-item Dimension list.
            config.Parameter5 = parameter5;
            Assert.True(Create(config).Run().Changes);
            // Only the path and the start of $filter are pinned; the rest of the filter text is
            // left open.
            Assert.StartsWith($"GET /bc/{set}?$filter=", _request);
            // A count of 2 shows that neither record overwrote the other.
            Assert.Equal(2, Convert.ToInt32(Db.Scalar($"select count(*) from {table} where int_company = @p0", _company)));
        }

        [Fact]
        public void MelroroArticleImportStoresTheItemsAsArticles()
        {
            // The article lookup below filters on number, not company, so the number carries the
            // random company id to stay unique between runs.
            string no = "BC" + _company;
            using var api = Api("{\"value\":[{\"str_no\":\"" + no + "\",\"str_name\":\"Kabel\",\"dec_pricebuy\":2.5}]}");
            Assert.True(Create(Config(351, api)).Run().Changes);
            Assert.Equal("Kabel", Db.Scalar("select str_name from article where str_no = @p0", no));
        }

        [Fact]
        public void ManagerExportPostsTheCompanysSalesmenItDoesNotHoldYet()
        {
            // Db.Insert returns the new row's id, which the export is expected to send as
            // str_code.
            var salesman = Db.Insert("salesman", "int_company,str_name,str_email,int_deleted", _company, "Chef", "chef@x", 0);
            var requests = new List<string>();
            // Every request is kept in arrival order, and each one gets an empty value list; the
            // lock guards the list against concurrent handler calls.
            using var api = new LocalServer(c => { lock (requests) requests.Add(c.Request.HttpMethod + " " + LocalServer.Body(c)); LocalServer.Reply(c, 200, "{\"value\":[]}"); });
            Assert.True(Create(Config(354, api)).Run().Changes);
            // The POST is expected as the second request; str_phone goes out as null because the
            // inserted salesman has no phone.
            Assert.Equal("POST {\"str_code\":\"" + salesman + "\",\"str_name\":\"Chef\",\"str_email\":\"chef@x\",\"str_phone\":null}", requests[1]);
        }

        [Fact]
        public void ReadBackWritesThePostedInvoicesNumberToThePreInvoice()
        {
            var preinvoice = Db.Insert("preinvoice", "str_assigner", "Kund");
            // The queued row's int_readback holds the pre-invoice id, which the server's reply
            // echoes back as int_preinvoice_id.
            var row = Db.Insert("external_sync", "int_company,int_objecttype,str_data,int_readback,time_created", _company, 2, "<str_no>C1</str_no>", preinvoice, DateTime.Now);
            using var api = Api("{\"value\":[{\"int_documentno\":\"9001\",\"int_preinvoice_id\":\"" + preinvoice + "\",\"draft_guid_id\":\"902a5742-06b1-ee11-8445-00155dbac435\"}]}");
            var config = Config(355, api);
            // Parameter9 gives the base address for the read-back, here the same local server.
            config.Parameter9 = api.Url + "bc";
            Assert.True(Create(config).Run().Changes);
            // Passes when document number 9001 lands on the pre-invoice and the queue row's
            // int_readback is reset to 0.
            Assert.Equal((9001, 0), (Convert.ToInt32(Db.Scalar("select int_documentno from preinvoice where id = @p0", preinvoice)), Convert.ToInt32(Db.Scalar("select int_readback from external_sync where id = @p0", row))));
        }

        [Fact]
        public void CustomerInvoiceImportOnAConfigsFirstRunStoresEachProjectsSumAndThePdf()
        {
            var requests = new List<string>();
            using var api = new LocalServer(c =>
            {
                // Unescaped so that the endpoint suffixes and the filter can be matched as plain
                // text.
                var path = Uri.UnescapeDataString(c.Request.RawUrl);
                lock (requests) requests.Add(path);
                // The pdfDocument reply links back to this server's /content path, whose four
                // bytes become the stored file.
                if (path.EndsWith("/pdfDocument")) LocalServer.Reply(c, 200, "{\"pdfDocumentContent@odata.mediaReadLink\":\"" + c.Request.Url.AbsoluteUri + "/content\"}");
                else if (path.EndsWith("/content")) LocalServer.Reply(c, 200, new byte[] { 37, 80, 68, 70 });
                else LocalServer.Reply(c, 200, path.Contains("glEntries")
                    ? "{\"value\":[{\"str_type\":\"Customer\",\"dec_sum\":-600,\"str_project\":\"P1\"},{\"str_type\":\"Customer\",\"dec_sum\":-400,\"str_project\":\"P1\"}]}"
                    : "{\"value\":[{\"int_documentno\":\"7001\",\"str_invoicetype\":\"Invoice\",\"str_customername\":\"Kund\",\"draft_guid_id\":\"902a5742-06b1-ee11-8445-00155dbac435\"}]}");
            });
            // With no Sync set this counts as a first run, so the filter date comes from
            // SetFetchFrom's default.
            var config = Config(336, api);
            (config.Parameter5, config.Parameter9) = ("PROJEKT", api.Url + "bc");
            Assert.True(Create(config).Run().Changes);
            // Only the first characters of that default date are checked.
            Assert.StartsWith("/bc/salesInvoices?$filter=systemModifiedAt gt 175", requests[0]);
            // The PDF is fetched through the draft guid of the invoice.
            Assert.Contains("/bc/salesInvoices(902a5742-06b1-ee11-8445-00155dbac435)/pdfDocument", requests);
            // The entries sum to -600 + -400 = -1000, and the stored 1000 shows that the sign is
            // flipped.
            Assert.Equal(1000m, Convert.ToDecimal(Db.Scalar("select dec_sum from imported_invoice where int_company = @p0", _company)));
            // Exactly one file row for the company means the PDF was stored once for the single
            // invoice.
            Assert.Equal(1, Convert.ToInt32(Db.Scalar("select count(*) from imported_invoice_file where int_company = @p0", _company)));
        }

        [Fact]
        public void ExportPostsAQueuedProjectAndCompletesItsRow()
        {
            // The str_data XML supplies the fields of the expected POST; status 4 is checked
            // further down.
            var row = Db.Insert("external_sync", "int_company,int_objecttype,str_data,int_attempts,int_noretry,time_created", _company, 1,
                "<str_workingsite>Site</str_workingsite><str_no>C1</str_no><str_project>P1</str_project><time_start>2025-03-10</time_start><int_status>4</int_status>", 0, 0, DateTime.Now);
            using var api = Api("{\"str_code_of_project\":\"P1\"}");
            var config = Config(350, api);
            // Both project exports are handed to the factory explicitly, unlike the strategy-built
            // jobs above.
            var service = new ExternalSyncService(new ExternalSyncRepository(Options));
            var factory = new ExportsFactory(service, NullLogger<ExportHandler>.Instance,
                new IExport[] { new CreateProjectExport(), new UpdateProjectExport(new ImportedProjectService(new ImportedProjectRepository(Options))) });
            Assert.True(factory.AppliesTo(config));
            Assert.True(factory.Create(config).Run().Changes);
            // Status 4 (Closed) goes out as int_closed 1.
            Assert.Equal("POST /bc/projectsImport Basic dTpw {\"str_code_of_project\":\"P1\",\"str_name\":\"Site\",\"str_customer_number\":\"C1\",\"str_date_of_beginning\":\"2025-03-10\",\"str_date_of_end\":null,\"int_closed\":1}", _request);
            // A set time_completed shows that the export marked the queued row done.
            Assert.NotNull(Db.Scalar("select time_completed from external_sync where id = @p0", row));
        }
    }
}

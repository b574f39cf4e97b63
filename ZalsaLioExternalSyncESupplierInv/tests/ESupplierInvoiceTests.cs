/*
 * Runs the supplier invoice import (resource type 288) through a container built by
 * Startup.Create. The encrypted ini file is written beside the test binaries first, and a project
 * numbered 12-345 is seeded under a random company. A LocalServer stands in for the admin API and
 * records each call. The test then checks the exact calls made and the invoice row stored on the
 * project.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Container;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Encryption;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.Tests
{
    public class ESupplierInvoiceTests
    {
        /// <summary>
        /// The DSN comes from an environment variable; the static initializer throws when it is
        /// missing, so no test in the class can run without it.
        /// </summary>
        static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL") ?? throw new Exception("MELRORO_TEST_SQL is not set");

        /// <summary>The container's strategy picks the factory for the config, as the program's sync loop does; a LocalServer
        /// stands in for the admin API the system options name (ApiAdmin).</summary>
        [Fact]
        public void ImportStoresUnprocessedInvoicesOnTheReferencedProjectAndMarksThemProcessed()
        {
            // The file holds the DSN and "1" on two lines, encrypted with IniFileEncryption, and
            // is written before the container is built.
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "melroro.ini"), new IniFileEncryption().Encrypt(Dsn + Environment.NewLine + "1"), Encoding.Default);
            var services = Startup.Create("test").Services;
            // The random company number keeps the Single query to this run's invoice; id is the
            // invoice id the API serves.
            int company = new Random().Next(100000, int.MaxValue), id = new Random().Next(1000, 100000);
            var invoiceNo = "INV" + company;
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                // The project's parts 12, 345, 0 go with the invoice's OrderReference "12-345".
                db.project.Add(new project { int_company = company, str_project = "12-345", int_project0 = 12, int_project1 = 345, int_project2 = 0 });
                db.SaveChanges();
            }
            var calls = new List<string>();
            using (var api = new LocalServer(c =>
            {
                var path = c.Request.Url.PathAndQuery;
                lock (calls) calls.Add(c.Request.HttpMethod + " " + path);
                // The unprocessed list holds one invoice; the pdf and xml paths return base64
                // fields, and any other path, setprocessed included, gets an empty body.
                LocalServer.Reply(c, 200, c.Request.Url.AbsolutePath == "/api/esupplierinvoice/unprocessed"
                    ? "[{\"Id\":" + id + ",\"InvoiceNumber\":\"" + invoiceNo + "\",\"Total\":125.5,\"Created\":\"2026-03-01T10:00:00\",\"Reference\":\"x\",\"OrderReference\":\"12-345\"}]"
                    : path.EndsWith("/pdf") ? "{\"Pdf\":\"JVBERi0=\"}" : path.EndsWith("/xml") ? "{\"Xml\":\"PGEvPg==\"}" : "");
            }))
            {
                ((SystemOptions)services.GetRequiredService<ISystemOptions>()).ApiAdmin = api.Url;
                // ApiAdmin was set on the concrete options just above. Parameter1 has a leading
                // space and two ids, which the first request shows trimmed and sent as two
                // peppolIds values with the colon escaped.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 288, Company = company, Parameter1 = " 0007:1,0007:2", Parameter2 = "0" };
                Assert.True(services.GetRequiredService<IExternalSyncStrategy>().Create(config).Run().Changes);
            }
            // Exact equality fixes the order: list, pdf, xml, then the PATCH that marks the
            // invoice processed, with no other calls.
            Assert.Equal(new[] { "GET /api/esupplierinvoice/unprocessed?peppolIds=0007%3A1&peppolIds=0007%3A2", $"GET /api/esupplierinvoice/{id}/pdf", $"GET /api/esupplierinvoice/{id}/xml", $"PATCH /api/esupplierinvoice/{id}/setprocessed" }, calls);
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var invoice = db.SupplierInvoices.Single(x => x.int_company == company);
                // The invoice keeps its number and total, takes project parts 12 and 345 from the
                // reference, and stores the file size the served payloads give.
                Assert.Equal((invoiceNo, 125.5m, 12, 345, 5), (invoice.str_invoice_number, invoice.dec_total, invoice.int_project0, invoice.int_project1, invoice.int_filesize));
            }
        }
    }
}

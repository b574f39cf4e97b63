/*
 * Integration tests that build each sync job the way the program does and run it against an
 * in-process HTTP server acting as the SOAP GetData service. The fake server refuses requests
 * without the expected Basic credentials. It records every accepted call in the shared list. It
 * answers with the serialized DataTable registered for the requested strDb. Each test then checks
 * the returned sync key and the rows saved in SQL Server, filtered by a random company number.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using System.Xml.Serialization;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.BriljantAsp.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory) against a LocalServer
    /// answering the SOAP GetData call: a 401 Basic challenge until credentials come, then the table for the asked database.</summary>
    public class BriljantAspTests
    {
        /// <summary>
        /// Random company numbers keep each test's saved rows apart, so the Single lookups match
        /// only that test's row.
        /// </summary>
        static readonly Random Rnd = new Random();
        static readonly XNamespace B = "Briljant";

        /// <summary>
        /// Column types come from the row values, so Table("fnr", 1001) gives one int column. Row
        /// needs a non-null value for every name.
        /// </summary>
        static DataTable Table(string columns, params object[] row)
        {
            var t = new DataTable("t");
            var names = columns.Split(',');
            for (var i = 0; i < names.Length; i++) t.Columns.Add(names[i], row[i].GetType());
            t.Rows.Add(row);
            return t;
        }

        /// <summary>Runs a config of the given type; tables maps strDb to the table GetData returns; calls get "db iID sql".</summary>
        static IExternalSyncResult Run(int type, int company, Dictionary<string, DataTable> tables, List<string> calls, Action<Core.Types.__ExternalSync.ExternalSyncConfig, string> set)
        {
            using (var api = new LocalServer(c =>
            {
                // Any header other than Basic for user:pw gets a 401 with a challenge, so the job
                // must send these credentials to get data.
                if (c.Request.Headers["Authorization"] != "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes("user:pw")))
                {
                    c.Response.AddHeader("WWW-Authenticate", "Basic realm=\"b\"");
                    LocalServer.Reply(c, 401, "");
                    return;
                }
                // Single throws unless the request carries exactly one GetData element.
                var call = XDocument.Parse(LocalServer.Body(c)).Descendants(B + "GetData").Single();
                // The handler runs on the server's threads, so adds are locked.
                lock (calls) calls.Add($"{call.Element(B + "strDb").Value} {call.Element(B + "iID").Value} {call.Element(B + "strSQL").Value}");
                var result = new StringWriter();
                // An strDb missing from tables throws here, so that call gets no table.
                new XmlSerializer(typeof(DataTable), new XmlRootAttribute("GetDataResult") { Namespace = "Briljant" }).Serialize(result, tables[call.Element(B + "strDb").Value]);
                c.Response.ContentType = "text/xml; charset=utf-8";
                // Re-parsing drops the XML declaration StringWriter writes, so the result can sit
                // inside the envelope.
                LocalServer.Reply(c, 200, "<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><GetDataResponse xmlns=\"Briljant\">"
                    + XDocument.Parse(result.ToString()).Root + "</GetDataResponse></s:Body></s:Envelope>");
            }))
            {
                // SyncKey 40 is the starting point; the first test expects it in the query as
                // "rtr.regunr > 40".
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = company, SyncKey = "40" };
                set(config, api.Url + "briljant.asmx");
                // The strategy from the program's container picks the factory by ResourceType.
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        [Fact]
        public void InvoiceImportStoresProjectInvoicesMarksCanceledOnesAndKeepsTheHighestRegunr()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var calls = new List<string>();
            // Type 226 takes URL, user, password and the id 7 from Parameter3 to Parameter6.
            var result = Run(226, company, new Dictionary<string, DataTable>
            {
                ["dr"] = Table("projectNumber,documentno,sum,invdate,customerid,customername,invoiceTotal,invoiceType,regunr", "10-100", 1001, -1500m, "20260301", "9", "Kund", 1875m, "F", 57),
                ["dp"] = Table("fnr", 1001),
            }, calls, (c, url) => { c.Parameter3 = url; c.Parameter4 = "user"; c.Parameter5 = "pw"; c.Parameter6 = "7"; });

            // The new key is the row's regunr, 57.
            Assert.Equal("57", result.SyncKey);
            // The 7 from Parameter6 is sent as iID.
            Assert.StartsWith("dr 7 ", calls[0]);
            Assert.Contains("rtr.regunr > 40", calls[0]);
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var row = db.imported_invoice.Single(x => x.int_company == company);
                // "10-100" is expected as project parts 10 and 100, and -1500 as 1500; canceled is
                // expected as 1 while "dp" lists fnr 1001.
                Assert.Equal((1001, 10, 100, 1500m, 1), (row.int_documentno, row.int_project0, row.int_project1, row.dec_sum, row.int_canceled));
            }
        }

        [Fact]
        public void SupplierInvoiceImportStoresCreditsWithTheNetSumAsPositive()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // Type 229 reads the same settings one parameter lower, Parameter2 to Parameter5.
            var result = Run(229, company, new Dictionary<string, DataTable>
            {
                ["dr"] = Table("projectNumber,documentNo,invoiceDate,supplierName,sum,invoiceTotal,supplierInvoiceNo,invoiceType,regunr", "10-100", 2002, "20260302", "Lev", -200m, -250m, "F-1", "K", 61),
            }, new List<string>(), (c, url) => { c.Parameter2 = url; c.Parameter3 = "user"; c.Parameter4 = "pw"; c.Parameter5 = "7"; });

            Assert.Equal("61", result.SyncKey);
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var row = db.imported_supplierinvoice.Single(x => x.int_company == company);
                // The credit's sum -200 is expected as 200, while the invoice total keeps -250.
                Assert.Equal((2002, 200m, -250m, "K"), (row.int_documentno, row.dec_sum, row.dec_invoice_total, row.str_supplierinvoicetype));
            }
        }
    }
}

/*
 * Integration tests that run the import, export and file-export jobs end to end against two
 * LocalServers and the SQL Server database behind ProgramServices. Each test then asserts on the
 * exact order and text of the requests the servers saw. Run starts both servers, builds an
 * ExternalSyncConfig from their URLs, checks that the strategy maps that config to the job type
 * under test, and runs a job built by the test. Own seeds workorders in the database. Every
 * request is appended to one shared list under a lock, so a list index gives the call order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Melroro.ApiClient.Client;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Planon.ApiClient;
using ZalsaLio.ExternalSync.Planon.Export;
using ZalsaLio.ExternalSync.Planon.Export.File;
using ZalsaLio.ExternalSync.Planon.Export.Workorder;
using ZalsaLio.ExternalSync.Planon.Import.Workorders;
using Config = ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig;

namespace ZalsaLio.ExternalSync.Planon.Tests
{
    /// <summary>The container's strategy picks each job's factory. The Entra ID token comes from login.microsoftonline.com,
    /// fixed in Oauth2Credentials with no setting, so each job then runs with its own PlanonApiClient over a local bearer,
    /// against LocalServers for Planon (Parameter1) and for the product's own API (Parameter9). Requests are logged as
    /// "METHOD path body"; Planon's as "METHOD path auth subscription-key planon-key body".</summary>
    public class PlanonTests
    {
        /// <summary>
        /// Each call opens a new context on ProgramServices.Dsn, and the caller disposes it.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);
        static IWorkorderService Workorders => ProgramServices.Services.Value.GetRequiredService<IWorkorderService>();

        /// <summary>
        /// Serves as both the configuration and its authentication. Every credential property is
        /// null, and Authenticate only sets a fixed bearer, which is why each request to the
        /// supplier API logs "Bearer T".
        /// </summary>
        class LocalBearer : IAuthenticationConfiguration, IAuthentication
        {
            public string Url => null; public string ClientId => null; public string ClientSecret => null; public string Username => null; public string Password => null;
            public IAuthentication AuthenticationMethod => this;
            public Task<HttpClient> Authenticate(HttpClient client)
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", "T");
                return Task.FromResult(client);
            }
        }

        /// <summary>
        /// One client is shared by all tests; its two fixed headers appear in each logged supplier
        /// request as "sub key".
        /// </summary>
        static readonly PlanonApiClient Planon = new PlanonApiClient(new LocalBearer(), new Dictionary<string, string> { ["Ocp-Apim-Subscription-Key"] = "sub", ["X-Planon-Key"] = "key" },
            NullLogger<PlanonApiClient>.Instance);

        /// <summary>Runs job(config, own API client) with both servers up; Created is an hour ago.</summary>
        static IExternalSyncResult Run<T>(int type, string system, List<string> log, Func<string, string> planon, Func<string, string> own, Func<Config, ValbeTraClient, T> job,
            Action<Config> set = null) where T : IExternalSync
        {
            // The handler logs the method, the unescaped path and the body, plus the auth and key
            // headers on the supplier side. It then asks reply for the answer to "METHOD path"; a
            // null answer becomes a 500 with body "down", which is how a test makes one fetch
            // fail.
            LocalServer Server(bool isPlanon, Func<string, string> reply) => new LocalServer(c =>
            {
                var r = c.Request;
                // The path is unescaped so asserts can match the query text, such as $filter and
                // the colons of modified_after, literally.
                var path = Uri.UnescapeDataString(r.Url.PathAndQuery);
                lock (log) log.Add($"{r.HttpMethod} {path} " + (isPlanon ? $"{r.Headers["Authorization"]} {r.Headers["Ocp-Apim-Subscription-Key"]} {r.Headers["X-Planon-Key"]} " : "") + LocalServer.Body(c));
                var body = reply(r.HttpMethod + " " + path);
                LocalServer.Reply(c, body == null ? 500 : 200, body ?? "down");
            });
            using (var planonApi = Server(true, planon))
            using (var ownApi = Server(false, own))
            {
                // set runs after these defaults, so a test can override or add any parameter.
                var config = new Config { ResourceType = type, Company = 1, Status = 1, Parameter1 = planonApi.Url.TrimEnd('/'), Parameter9 = ownApi.Url, Parameter10 = "apikey",
                    Parameter13 = system, Created = DateTime.Now.AddHours(-1) };
                set?.Invoke(config);
                // The test needs the strategy to build a T for this config, so ResourceType and
                // Parameter13 must select that job. The strategy's instance is then dropped, and
                // the job built by the test runs instead.
                Assert.IsType<T>(ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config));
                // The client for the product's own API points at the second server with the same
                // key as Parameter10.
                return job(config, new ValbeTraClient(new Uri(config.Parameter9), new HttpClient(), "apikey", null)).Run();
            }
        }

        /// <summary>
        /// The workorder is saved first so it has an Id. add can then change it or add rows that
        /// reference wo.Id, and a second save stores them.
        /// </summary>
        static Workorder Own(string system, string reference, Action<Entities, Workorder> add = null)
        {
            var wo = Workorder.Create(1, x => { x.ExternalSystem = system; x.ExternalReference = reference; });
            using (var db = Db()) { db.Workorder.Add(wo); db.SaveChanges(); add?.Invoke(db, wo); db.SaveChanges(); }
            return wo;
        }

        /// <summary>
        /// The list returns P1 and P2: P1 is Assigned with one comment and one attachment, and P2
        /// is Cancelled. With the status filter "ass" only P1 goes on to the own API, giving six
        /// requests: the list, P1, the import, the comment, the file and P2.
        /// </summary>
        [Fact]
        public void ImportSendsEachChangedOrderOfAWantedStatusWithItsCommentsAndAttachments()
        {
            var log = new List<string>();
            // The comment is dated now, which is within the hour since the config's Created.
            var now = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            var result = Run(382, "Planon", log,
                p => p.EndsWith("/orders/P1") ? "{\"number\":\"P1\",\"status\":\"Assigned\",\"description\":\"Leak\",\"property\":{\"code\":\"ab-1-2-34567-x\"},\"reported_on\":\"2026-01-02T00:00:00\","
                        + "\"comments\":[{\"start_date\":\"" + now + "\",\"comment\":\"Hi\",\"inserted_by\":\"Bo\"}],\"attachments\":[{\"filename\":\"a.txt\",\"data\":\"data:text/plain;base64,aGk=\"}]}"
                    : p.EndsWith("/orders/P2") ? "{\"number\":\"P2\",\"status\":\"Cancelled\"}" : "[{\"number\":\"P1\"},{\"number\":\"P2\"}]",
                o => o.Contains("import") ? "{\"data\":{\"id\":77}}" : "{}",
                (c, own) => new ImportWorkorders(new ImportWorkordersConfig(c), Planon, own, NullLogger<ImportWorkorders>.Instance), c => c.Parameter16 = "ass");
            Assert.True(result.Changes);
            // modified_after is checked only to the hour, three hours before local now and written
            // with a trailing Z. Minutes and seconds are wildcards, so the timing of the run does
            // not matter.
            Assert.Matches($"^GET /PlanonSuppliers/orders\\?modified_after={DateTime.Now.AddHours(-3):yyyy-MM-ddTHH}:..:..Z Bearer T sub key $", log[0]);
            Assert.Equal("GET /PlanonSuppliers/orders/P1 Bearer T sub key ", log[1]);
            // The property code arrives upper-cased and shortened as asserted. start_date carries
            // the value of reported_on because the order had no start_date of its own.
            Assert.StartsWith("POST /v1/workorder/commands/import {\"CompanyId\":1,\"DefaultProject\":null,\"UpdateIfExists\":false,\"ExternalSystem\":\"Planon\",\"Data\":{\"number\":\"P1\","
                + "\"status\":\"Assigned\",\"property\":{\"code\":\"AB-1-2-3456\"},\"start_date\":\"2026-01-02T00:00:00\",", log[2]);
            // description is not a property of Workorder, yet it still reaches the import through
            // the extension data.
            Assert.Contains("\"description\":\"Leak\"", log[2]);
            // The comment text is the comment, then " - ", then inserted_by, sent under id 77,
            // which the import answer returned.
            Assert.Equal("PUT /v1/workorder/77/comments {\"content\":\"Hi - Bo\"}", log[3]);
            // The file goes as a multipart upload; CRLFs are flattened so one regex can see both
            // the filename and the content.
            Assert.Matches("^PUT /v1/workorder/77/files/filer/ .*filename=a.txt.*hi", log[4].Replace("\r\n", " "));
            Assert.Equal("GET /PlanonSuppliers/orders/P2 Bearer T sub key ", log[5]);
            Assert.Equal(6, log.Count);
        }

        /// <summary>
        /// Two orders are seeded. One is linked to P9, Finished and has a time report, which yields
        /// a finish PUT whose comment is the report's date and description joined by a newline. The
        /// other is unlinked; the own API lists it, so it is posted as new and then linked to the
        /// returned number P10.
        /// </summary>
        [Fact]
        public void ExportPutsStatusChangesAndPostsNewWorkordersThenLinksThemToTheirPlanonNumber()
        {
            // A unique system name keeps this test's workorders apart from other rows in the
            // shared database.
            string system = "pl" + Guid.NewGuid().ToString("N");
            var finished = Own(system, "P9", (db, wo) =>
            {
                wo.SetStatus(WorkorderStatus.Finished);
                db.TimeReport.Add(new TimeReport { WorkorderId = wo.Id, Status = 1, Date = new DateTime(2026, 3, 4), Description = "Fixed" });
            });
            var fresh = Own(null, null);
            var log = new List<string>();
            // custom8 value 3 maps through Parameter8 "3=G3" to group G3, and project_CustomText1
            // becomes the property. Parameter14 and Parameter15 fill the supplier and the
            // requestor.
            var result = Run(383, system, log, p => "{\"number\":\"P10\"}",
                o => "{\"rows\":[{\"id\":" + fresh.Id + ",\"description\":\"New\",\"custom8\":3,\"project_CustomText1\":\"B1\",\"comment\":\"c\"}]}",
                (c, own) => new ExportWorkorder(new ExportConfig(c), Planon, Workorders, own, NullLogger<ExportWorkorder>.Instance),
                c => { c.Parameter8 = "3=G3"; c.Parameter14 = "sup"; c.Parameter15 = "req"; });
            Assert.True(result.Changes);
            Assert.Equal("PUT /PlanonSuppliers/orders/P9/status/finish Bearer T sub key {\"comment\":\"2026-03-04\\nFixed\",\"reason\":null,\"alert_requestor\":true}",
                log[0]);
            Assert.StartsWith("GET /v1/workorder?page=1&rows=1000&$filter=created ge ", log[1]);
            Assert.Equal("POST /PlanonSuppliers/orders Bearer T sub key {\"property\":\"B1\",\"group\":\"G3\",\"description\":\"New\",\"comment\":\"c\",\"serviceprovider_supplier\":\"sup\",\"external_requestor\":\"req\"}",
                log[2]);
            // The link is checked in the database: the fresh workorder must now carry this test's
            // system and P10.
            using (var db = Db())
                Assert.Equal((system, "P10"), db.Workorder.Where(x => x.Id == fresh.Id).Select(x => new { x.ExternalSystem, x.ExternalReference }).AsEnumerable().Select(x => (x.ExternalSystem, x.ExternalReference)).Single());
        }

        /// <summary>
        /// The folder listing nests b.pdf in a subfolder, so the walk has to cover subfolders. The
        /// order already lists a.pdf, so a.pdf is never downloaded, and only b.pdf is fetched and
        /// posted.
        /// </summary>
        [Fact]
        public void FileExportUploadsTheFilesThePlanonOrderLacks()
        {
            string system = "pl" + Guid.NewGuid().ToString("N");
            var wo = Own(system, "P11");
            var log = new List<string>();
            var result = Run(385, system, log, p => p.StartsWith("GET") ? "{\"attachments\":[{\"filename\":\"a.pdf\"}]}" : "{}",
                o => o.Contains("folder-structure") ? "{\"files\":[{\"filename\":\"a.pdf\",\"path\":\"filer/a.pdf\"}],\"subFolders\":[{\"files\":[{\"filename\":\"b.pdf\",\"path\":\"filer/x/b.pdf\"}]}]}" : "hi",
                (c, own) => new ExportFile(new ExportConfig(c), Planon, own, Workorders, NullLogger<ExportFile>.Instance));
            Assert.True(result.Changes);
            // The order is the folder listing, then the order, then b.pdf's download, then its
            // upload as a base64 data URI, with the filename also used as the description.
            Assert.Equal(new[] { $"GET /v1/workorder/{wo.Id}/files/query/folder-structure ", "GET /PlanonSuppliers/orders/P11 Bearer T sub key ", $"GET /v1/workorder/{wo.Id}/files/filer/x/b.pdf ",
                "POST /PlanonSuppliers/orders/P11/attachments Bearer T sub key {\"filename\":\"b.pdf\",\"description\":\"b.pdf\",\"data\":\"data:application/octet-stream;base64,aGk=\"}" }, log);
        }

        /// <summary>
        /// The list gives P1 starting in the past and P2 starting far ahead. With Parameter15 set
        /// to Scheduled, the run makes three requests and reports no changes, which the test name
        /// ties to keeping the sync time.
        /// </summary>
        [Fact]
        public void AScheduledOrderStartingLaterKeepsTheSyncTimeSoTheNextRunListsItAgain()
        {
            var log = new List<string>();
            var result = Run(382, "Planon", log, p => p.EndsWith("/orders/P1") ? "{\"number\":\"P1\",\"comments\":[],\"attachments\":[]}"
                    : "[{\"number\":\"P1\",\"start_date\":\"2020-01-01T00:00:00\"},{\"number\":\"P2\",\"start_date\":\"2999-01-01T00:00:00\"}]",
                o => "{\"data\":{\"id\":77}}", (c, own) => new ImportWorkorders(new ImportWorkordersConfig(c), Planon, own, NullLogger<ImportWorkorders>.Instance), c => c.Parameter15 = "Scheduled");
            Assert.Equal((false, 3), (result.Changes, log.Count));
        }

        /// <summary>
        /// P1's fetch gets a 500, and P2 is Cancelled and so filtered out by "ASS", leaving nothing
        /// to import. The failed number is named in ReportError, yet P2 is still fetched, giving
        /// three requests.
        /// </summary>
        [Fact]
        public void AnOrderPlanonFailsToGiveIsReportedAndTheRunGoesOn()
        {
            var log = new List<string>();
            var result = Run(382, "Planon", log, p => p.EndsWith("/orders/P1") ? null : p.EndsWith("/orders/P2") ? "{\"number\":\"P2\",\"status\":\"Cancelled\"}" : "[{\"number\":\"P1\"},{\"number\":\"P2\"}]",
                o => "{}", (c, own) => new ImportWorkorders(new ImportWorkordersConfig(c), Planon, own, NullLogger<ImportWorkorders>.Instance), c => c.Parameter16 = "ASS");
            Assert.Equal((false, "Could not fetch workorders from Planon: P1"), (result.Changes, result.ReportError));
            Assert.Equal(3, log.Count);
        }
    }
}

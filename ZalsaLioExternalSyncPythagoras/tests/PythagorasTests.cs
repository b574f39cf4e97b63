/*
 * Runs the Pythagoras errand import and the work order export through the program's container
 * against one loopback server that plays both Pythagoras and the own API, then checks the stored
 * work orders and the logged requests. Each test uses a random company so its rows stay apart in
 * the shared database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Pythagoras.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for Pythagoras (api_key k) and the own API (/v/); requests are logged as "METHOD path body".</summary>
    public class PythagorasTests
    {
        static readonly Random Rnd = new Random();
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        /// <summary>
        /// Starts the server, builds a config of the given type, lets set adjust it, then runs the
        /// job the strategy picks; the server is disposed once Run returns.
        /// </summary>
        static IExternalSyncResult Run(int type, int company, Func<string, string> reply, List<string> log, Action<Core.Types.__ExternalSync.ExternalSyncConfig> set)
        {
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                var body = LocalServer.Body(c);
                string answer;
                // Every request is logged before the key check; one bearing neither key k nor vk,
                // or one that reply returns null for, gets 404.
                lock (log) { log.Add($"{r.HttpMethod} {r.Url.PathAndQuery} {body}"); answer = r.Headers["api_key"] == "k" || r.Headers["API-KEY"] == "vk" ? reply(r.Url.PathAndQuery) : null; }
                LocalServer.Reply(c, answer == null ? 404 : 200, answer ?? "");
            }))
            {
                // Parameter1 and 2 address Pythagoras, Parameter4 and 5 the own API under /v/; set
                // may overwrite any of them.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = company, Parameter1 = api.Url, Parameter2 = "k", Parameter4 = api.Url + "v/", Parameter5 = "vk" };
                set(config);
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        /// <summary>
        /// Builds an errand JSON with an id, a phase name and a Status value.
        /// </summary>
        static string Errand(int id, string phase, string status) => "{\"id\":" + id + ",\"phaseName\":\"" + phase + "\",\"errandValueMap\":{\"Status\":{\"searchableValue\":\"" + status + "\"}}}";

        [Fact]
        public void ImportTakesOngoingErrandsThatPassTheRulesThenWritesTheOrderIdBackAndUploadsTheDocuments()
        {
            // An id of at least 100000000 keeps id - 1 and id - 2 positive.
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next(100000000, int.MaxValue);
            var log = new List<string>();
            // Of the three errands only the first is expected to import: the second has another
            // phase, and the third's Status Closed matches the Parameter8 rule. Parameter9 names
            // value type 77, whose existing value (id 3) receives the order id.
            var result = Run(342, company, path =>
                path.StartsWith("/errand/datainfo?includeValueMap=true&pN%5B%5D=GT%3Aupdated&pV%5B%5D=") ? "[" + Errand(id, "Pågående", "New") + "," + Errand(id - 1, "Avslutad", "Open") + "," + Errand(id - 2, "Pågående", "Closed") + "]"
                : path == $"/errand/{id}/valuetype/77/value" ? "{\"id\":3,\"version\":4}"
                : path == $"/errand/{id}/erranddocument" ? "[{\"documentFileId\":5,\"name\":\"a.pdf\"}]"
                : path == "/documentfile/5/data" ? "PDF"
                : path.StartsWith("/v/v1/workorder/") ? "[]" : null, log, c => { c.Parameter7 = "Status=Open; New"; c.Parameter8 = "Status=Closed"; c.Parameter9 = "77"; });

            Assert.True(result.Changes);
            int wo;
            using (var db = Db())
            {
                // Exactly one work order, referencing the errand id, is stored for this company.
                Assert.Equal(new[] { id.ToString() }, db.Workorder.Where(x => x.CompanyId == company).Select(x => x.ExternalReference).ToArray());
                wo = db.Workorder.Single(x => x.CompanyId == company).Id;
            }
            // The write-back PUT carries the value id 3 read earlier and the new work order id.
            Assert.Contains(log, x => x.StartsWith($"PUT /errand/{id}/valuetype/77/value ") && x.Contains("\"id\":3") && x.Contains($"\"value\":\"{wo}\""));
            // Document file 5 is fetched and posted to the own API as a.pdf with overwrite.
            Assert.Contains(log, x => x.StartsWith($"POST /v/v1/workorder/{wo}/files/filer?overwrite=true ") && x.Contains("filename=a.pdf") && x.Contains("PDF"));
        }

        [Fact]
        public void ImportTakesAnErrandWhoseIgnoredValueIsEmpty()
        {
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next(100000000, int.MaxValue);
            var log = new List<string>();
            // Status is null here; the test expects that not to count as the excluded Closed
            // value.
            var errand = "{\"id\":" + id + ",\"phaseName\":\"Pågående\",\"errandValueMap\":{\"Type\":{\"searchableValue\":\"A\"},\"Status\":null}}";
            var result = Run(342, company, path =>
                path.StartsWith("/errand/datainfo?") ? "[" + errand + "]"
                : path == $"/errand/{id}/valuetype/77/value" ? "{\"id\":3,\"version\":4}"
                : path == $"/errand/{id}/erranddocument" ? "[]"
                : path.StartsWith("/v/v1/workorder/") ? "[]" : null, log, c => { c.Parameter7 = "Type=A"; c.Parameter8 = "Status=Closed"; c.Parameter9 = "77"; });

            Assert.True(result.Changes);
            using (var db = Db())
                Assert.Equal(new[] { id.ToString() }, db.Workorder.Where(x => x.CompanyId == company).Select(x => x.ExternalReference).ToArray());
        }

        [Fact]
        public void ExportWritesMappedValuesAndCompletesTheErrandsOfFinishedOrders()
        {
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next(100000000, int.MaxValue), no = Rnd.Next(1000000, int.MaxValue);
            using (var db = Db())
            {
                // The property and object_value link through no, which the work order also holds
                // in Custom20; the mapping sets value type 12 to Klar.
                var property = new object_property { str_name = "workorder_custom20", str_fieldtype = "property" };
                db.object_property.Add(property); db.SaveChanges();
                db.object_value.Add(new object_value { int_property = property.id, int_no = no, str_xmldata = "<mapping><pythagoras Property=\"ErrandValueMapExport['12'].Value\" Value=\"Klar\"/></mapping>" });
                var wo = Workorder.Create(company, x => { x.ExternalSystem = "pythagoras"; x.ExternalReference = id.ToString(); x.Custom20 = no; });
                wo.SetStatus(WorkorderStatus.Completed);
                db.Workorder.Add(wo); db.SaveChanges();
                wo.Modified = wo.Created.GetValueOrDefault().AddMinutes(1); db.SaveChanges();
            }
            var log = new List<string>();
            // Parameter3 names flow 5 to execute, and Parameter4 is replaced by value type 9.
            var result = Run(346, company, path => path.Contains("/valuetype/") ? "{\"id\":1}" : path.EndsWith("/execute") ? "\"\"" : null, log, c => { c.Parameter3 = "5"; c.Parameter4 = "9"; });

            Assert.True(result.Changes);
            var puts = log.Where(x => x.StartsWith("PUT")).ToList();
            // Two PUTs are expected in order: the mapped value on type 12, then the fixed text on
            // type 9 for this order, which was created without a description.
            Assert.Equal(2, puts.Count);
            Assert.StartsWith($"PUT /errand/{id}/valuetype/12/value ", puts[0]);
            Assert.Contains("\"value\":\"Klar\"", puts[0]);
            Assert.StartsWith($"PUT /errand/{id}/valuetype/9/value ", puts[1]);
            Assert.Contains("\"value\":\"Beskrivning saknas\"", puts[1]);
            // Finished orders also run the errand's flow 5.
            Assert.Contains(log, x => x.StartsWith($"POST //errand/{id}/errandtypephasetypeflow/5/execute"));
        }
    }
}

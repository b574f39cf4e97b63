/*
 * Integration tests that run each job through the container's strategy against a local HTTP
 * server, then check the logged requests and the database rows. Each test draws a random company
 * id so its rows and stored token are its own. A test either lets the provider buy a token or
 * stores one first, which decides whether a POST /token reply is needed.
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

namespace ZalsaLio.ExternalSync.Next.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory) against a LocalServer standing
    /// in for the Next API under /v1; every request is logged as "METHOD path?query auth body".</summary>
    public class NextTests
    {
        /// <summary>
        /// Company ids are drawn from 100000 up to int.MaxValue.
        /// </summary>
        static readonly Random Rnd = new Random();
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        /// <summary>
        /// The optional set callback changes config parameters after the defaults are filled in and
        /// before the factory is chosen.
        /// </summary>
        static IExternalSyncResult Run(int type, int company, Dictionary<string, string> replies, List<string> log, Action<Core.Types.__ExternalSync.ExternalSyncConfig> set = null)
        {
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                // An absent Authorization header leaves an empty field, so a token request logs
                // two spaces between path and body.
                lock (log) log.Add($"{r.HttpMethod} {Uri.UnescapeDataString(r.Url.PathAndQuery)} {r.Headers["Authorization"]} {LocalServer.Body(c)}");
                // Replies are looked up by method and path without the query, so every page or
                // filter sent to one path gets the same reply.
                LocalServer.Reply(c, 200, replies[r.HttpMethod + " " + r.Url.AbsolutePath]);
            }))
            {
                // Parameter1 ends in "v1" with no slash, so the provider's "/token" and the
                // client's paths land under /v1.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = company,
                    Parameter1 = api.Url + "v1", Parameter2 = "key", Parameter3 = "db7", Parameter4 = "cid", Parameter5 = "sec", Sync = DateTime.Now.AddDays(-1) };
                set?.Invoke(config);
                // The strategy chooses the factory from ResourceType; the server is disposed only
                // after Run returns.
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        [Fact]
        public void SalesmanImportBuysATokenOnceThenStoresChangedUsersWithAccessToTheCompany()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var log = new List<string>();
            var user = "{\"id\":" + company + ",\"changed\":\"" + DateTime.Now.ToString("s") + "\",\"active\":true,\"email\":\"n" + company + "@x\",\"employeeno\":\"E" + company + "\",\"name\":\"Nils\"}";
            // Type 407 is the salesman import; no token is stored for a fresh company, so the
            // first request buys one.
            Assert.True(Run(407, company, new Dictionary<string, string> { ["POST /v1/token"] = "{\"access_token\":\"tok\",\"token_type\":\"bearer\"}",
                ["GET /v1/user/"] = "{\"page\":1,\"pages\":1,\"items\":[" + user + "]}" }, log).Changes);

            // The token request carries the key, database number and client credentials as a form
            // body, with no Authorization header.
            Assert.Equal("POST /v1/token  grant_type=password&username=db7&password=key&scope=&client_id=cid&client_secret=sec", log[0]);
            Assert.StartsWith("GET /v1/user/?filter_str={\"changed__ge\":\"", log[1]);
            // Changed users are filtered with active__le false and nextvehicleactive__ge true, and
            // the bearer token bought above is sent.
            Assert.EndsWith("\",\"active__le\":false,\"nextvehicleactive__ge\":true}&page=1 Bearer tok ", log[1]);
            using (var db = Db())
            {
                var salesman = db.salesman.Single(x => x.int_company == company);
                Assert.Equal(("n" + company + "@x", "Nils"), (salesman.str_username, salesman.str_name));
                Assert.True(db.access_link.Any(x => x.int_salesman == salesman.id && x.int_resource == company));
                // The token is stored JSON-serialized, so "tok" is kept as "\"tok\"".
                Assert.Equal("\"tok\"", db.external_sync_token.Single(x => x.int_company == company && x.str_name == "Next").str_data);
            }
        }

        [Fact]
        public void SalesmanImportTakesTheActiveOfTwoUsersSharingAnEmail()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var log = new List<string>();
            string user(int id, bool active) => "{\"id\":" + id + ",\"changed\":\"" + DateTime.Now.ToString("s") + "\",\"active\":" + (active ? "true" : "false")
                + ",\"email\":\"n" + company + "@x\",\"employeeno\":\"E" + id + "\",\"name\":\"Nils\"}";
            // Both users share one email; the first, with id company, is inactive, and the second,
            // with id company - 1, is active.
            Assert.True(Run(407, company, new Dictionary<string, string> { ["POST /v1/token"] = "{\"access_token\":\"tok\",\"token_type\":\"bearer\"}",
                ["GET /v1/user/"] = "{\"page\":1,\"pages\":1,\"items\":[" + user(company, false) + "," + user(company - 1, true) + "]}" }, log).Changes);

            using (var db = Db())
            {
                var salesman = db.salesman.Single(x => x.int_company == company);
                // The stored salesman takes the active user's employee number and gets status 0.
                Assert.Equal(("E" + (company - 1), (int?)0), (salesman.str_employeenumber, salesman.int_status));
            }
        }

        [Fact]
        public void WorkorderImportStoresChangedOrdersAndAdditionalOnesAsInvoicedByTheirOwnOrTheirProjectsStatus()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            using (var db = Db())
            {
                // A stored token means no token reply is registered; a token request here would
                // find no reply.
                db.external_sync_token.Add(new external_sync_token { int_company = company, str_name = "Next", str_data = "\"stored\"", time_created = DateTime.Now, time_modified = DateTime.Now });
                db.SaveChanges();
            }
            string order(int id, int project, int status) => "{\"id\":" + id + ",\"name\":\"W" + id + "\",\"projectid\":" + project + ",\"projectnumber\":\"P" + project + "\",\"statusid\":" + status + ",\"workorderno\":" + id + ",\"additionalworkorderno\":\"" + id + "A\"}";
            var log = new List<string>();
            // Type 386 is the work order import; Parameter9 "1" adds additional orders, and
            // Parameter10 "9" makes status code 9 the invoiced one. Trace: order company has
            // status 10 (code 1) in project 1 (status 5, code 1) and is not invoiced. Order
            // company - 1 has code 1 but project 2 has code 9, so it is invoiced. Order company -
            // 2 has its own status 90 (code 9) and is invoiced.
            Assert.True(Run(386, company, new Dictionary<string, string>
            {
                ["GET /v1/workorder/"] = "{\"page\":1,\"pages\":1,\"items\":[" + order(company, 1, 10) + "," + order(company - 1, 2, 10) + "," + order(company - 2, 1, 90) + "]}",
                ["GET /v1/additionalworkorder/"] = "{\"page\":1,\"pages\":1,\"items\":[" + order(company - 3, 1, 10) + "]}",
                ["GET /v1/status/workorder/"] = "{\"page\":1,\"pages\":1,\"items\":[{\"id\":10,\"code\":1},{\"id\":90,\"code\":9}]}",
                ["GET /v1/project/"] = "{\"page\":1,\"pages\":1,\"items\":[{\"id\":1,\"projectstatusid\":5},{\"id\":2,\"projectstatusid\":6}]}",
                ["GET /v1/status/project/"] = "{\"page\":1,\"pages\":1,\"items\":[{\"id\":5,\"code\":1},{\"id\":6,\"code\":9}]}",
            }, log, c => { c.Parameter9 = "1"; c.Parameter10 = "9"; }).Changes);

            Assert.StartsWith("GET /v1/workorder/?filter_str={\"changed__ge\":\"", log[0]);
            // Projects are fetched once, filtered by the distinct project ids of the orders.
            Assert.Contains(log, x => x.StartsWith("GET /v1/project/?filter_str={\"id__in\":[1,2]}"));
            using (var db = Db())
            {
                var statuses = db.Workorder.Where(x => x.CompanyId == company && x.ExternalSystem == "Next").ToList().ToDictionary(x => x.ExternalReference, x => x.Status);
                // Three plain orders plus one additional order.
                Assert.Equal(4, statuses.Count);
                // in the form the trip export (433) reads: "projectnumber:workorderno"
                Assert.Equal((WorkorderStatus.Invoiced, WorkorderStatus.Invoiced), (statuses[$"P2:{company - 1}"], statuses[$"P1:{company - 2}"]));
                Assert.NotEqual(WorkorderStatus.Invoiced, statuses[$"P1:{company}"]);
                // The additional order is in project 1 with code 1, so it is not invoiced; its key
                // ends in "A".
                Assert.NotEqual(WorkorderStatus.Invoiced, statuses[$"P1:{company - 3}A"]);
            }
        }

        [Fact]
        public void VehicleExportCreatesMissingResourcesWithTheStoredTokenAndKeepsTheirIds()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var car = new vehicle { int_company = company, str_licenseplate = "ABC" + company, str_name = "Van", time_created = DateTime.Now };
            using (var db = Db())
            {
                db.vehicle.Add(car);
                db.external_sync_token.Add(new external_sync_token { int_company = company, str_name = "Next", str_data = "\"stored\"", time_created = DateTime.Now, time_modified = DateTime.Now });
                db.SaveChanges();
            }
            var log = new List<string>();
            // Type 433 is the vehicle export; the empty resource list makes the vehicle count as
            // missing, so it is created as id 77, and its fuel entry is posted against that id.
            Assert.True(Run(433, company, new Dictionary<string, string> { ["GET /v1/resource/"] = "{\"page\":1,\"pages\":1,\"items\":[]}",
                ["POST /v1/resource/"] = "{\"id\":77}", ["POST /v1/resource/fuel"] = "{\"id\":5}" }, log).Changes);

            // Every request carries the stored token, so no token is bought.
            Assert.All(log, x => Assert.Contains(" Bearer stored ", x));
            Assert.Contains(log, x => x.StartsWith("POST /v1/resource/ ") && x.Contains("\"registrationno\":\"ABC" + company + "\""));
            Assert.Contains(log, x => x.StartsWith("POST /v1/resource/fuel ") && x.Contains("\"resourceid\":77"));
            using (var db = Db())
                Assert.Equal(("77", "Next"), db.vehicle.Where(x => x.id == car.id).Select(x => new { x.str_external_id, x.str_external_system }).AsEnumerable().Select(x => (x.str_external_id, x.str_external_system)).Single());
        }
    }
}

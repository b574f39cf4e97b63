/*
 * Integration tests for the Hantverksdata workorder and salesman imports and for the job that
 * marks invoiced workorders. They write through Entities to the SQL Server database at
 * ProgramServices.Dsn. Each test draws a random company id, runs one job through Run and reads the
 * resulting Workorder, salesman or access_link rows back with a fresh context. The fake server
 * answers login calls with a token equal to the last path segment. The Authorization header in the
 * log therefore shows which login produced the token each later request used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Hantverksdata.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for the Hantverksdata auth and REST APIs; every request is logged as "METHOD path auth".</summary>
    public class HantverksdataTests
    {
        /// <summary>
        /// One generator for the class; tests draw company and user ids from high ranges so their
        /// rows are told apart from each other's.
        /// </summary>
        static readonly Random Rnd = new Random();
        /// <summary>
        /// Each call opens a new context, so reads see what the job saved rather than cached
        /// entities.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        /// <summary>
        /// set runs after the defaults are filled in, so a test can add or override parameters. The
        /// job's result is returned so its Changes flag can be asserted.
        /// </summary>
        static IExternalSyncResult Run(int type, int company, string data, List<string> log, Action<Core.Types.__ExternalSync.ExternalSyncConfig> set = null)
        {
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                // Entries read like "GET /Users?companyId=42 Bearer authenticateuser", and tests
                // assert them by position.
                lock (log) log.Add($"{r.HttpMethod} {r.Url.PathAndQuery} {r.Headers["Authorization"]}");
                var login = r.Url.AbsolutePath.StartsWith("/api/Authentication/");
                // Any path under /api/Authentication/ gets a success body whose token is the
                // path's last segment. A POST to .../changecontext, for example, returns the token
                // "changecontext". Every other path gets the test's data.
                LocalServer.Reply(c, 200, login ? "{\"status\":\"Success\",\"token\":\"" + r.Url.Segments.Last() + "\",\"user\":{\"userId\":\"u" + Guid.NewGuid() + "\",\"companyId\":8}}" : data);
            }))
            {
                // Parameter3 is the server URL without its trailing slash and Parameter5 the same
                // URL with it. The user name is new on each run.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = company, Parameter1 = "user" + Guid.NewGuid(), Parameter2 = "pw",
                    Parameter3 = api.Url.TrimEnd('/'), Parameter5 = api.Url };
                set?.Invoke(config);
                // The strategy picks the factory from ResourceType. The server is disposed once
                // Run returns, so the job must finish its calls inside Run.
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        [Fact]
        public void WorkorderImportSwitchesSubdivisionThenStoresTheOrders()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var order = "H" + Guid.NewGuid();
            var log = new List<string>();
            Assert.True(Run(313, company, "[{\"OrderNumber\":\"" + order + "\",\"Mark\":\"Site 1\",\"Status\":90,\"Deleted\":0}]", log, c => { c.Parameter4 = "3"; c.Parameter6 = "7"; }).Changes);
            // The second request switches context with the token from the first login. The orders
            // request carries the token from that switch, which fixes the order: log in, change
            // context, then fetch.
            Assert.Equal("POST /api/Authentication/changecontext Bearer authenticateuser", log[1]);
            // The date in the query varies from run to run, so only its start and its token are
            // checked.
            Assert.StartsWith("GET /api/v1/Orders/basicOrderInfo?updatedAfterDateTime=", log[2]);
            Assert.EndsWith("Bearer changecontext", log[2]);
            using (var db = Db())
            {
                var wo = db.Workorder.Single(x => x.ExternalReference == order);
                // Mark is expected as WorkingSite and Parameter4 "3" as OfficeId.
                Assert.Equal((company, "Site 1", 3), (wo.CompanyId, wo.WorkingSite, wo.OfficeId));
            }
        }

        [Fact]
        public void WorkorderImportTranslatesTheOrdersStatusCode()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var order = "H" + Guid.NewGuid();
            // The test expects the API's status 60 to be stored as WorkorderStatus.Completed.
            Assert.True(Run(313, company, "[{\"OrderNumber\":\"" + order + "\",\"Mark\":\"Site 2\",\"Status\":60,\"Deleted\":0}]", new List<string>(), c => c.Parameter4 = "3").Changes);
            using (var db = Db())
                Assert.Equal(WorkorderStatus.Completed, db.Workorder.Single(x => x.ExternalReference == order).Status);
        }
    
        [Fact]
        public void SalesmanImportKeepsUsersOfTheCompanyNumberGivesThemAccessToTheCompanyAndFindsThemAgainNextRun()
        {
            // The id range keeps id - 1, used for the second user, positive.
            int company = Rnd.Next(100000, int.MaxValue), id = Rnd.Next(100000000, int.MaxValue);
            // Property 3 carries the company number that is compared with Parameter10.
            string user(int dbId, string no) => "{\"userDbId\":" + dbId + ",\"userId\":\"u" + dbId + "@x\",\"userName\":\"N" + dbId + "\",\"company\":{\"companyName\":\"C\"},\"properties\":[{\"propertyId\":3,\"propertyValue\":\"" + no + "\"}]}";
            var log = new List<string>();
            // Only the user with number 556 matches Parameter10, so one salesman is expected from
            // the two listed. Parameter6 is sent as companyId.
            Assert.True(Run(318, company, "{\"results\":[" + user(id, "556") + "," + user(id - 1, "557") + "]}", log, c => { c.Parameter6 = "42"; c.Parameter10 = "556"; }).Changes);
            Assert.Equal("GET /Users?companyId=42 Bearer authenticateuser", log[1]);
            // The second run lists the same user again. Single below then fails if that run
            // created a duplicate salesman.
            Run(318, company, "{\"results\":[" + user(id, "556") + "]}", log, c => { c.Parameter6 = "42"; c.Parameter10 = "556"; });
            using (var db = Db())
            {
                var salesman = db.salesman.Single(x => x.int_company == company);
                Assert.Equal(("u" + id + "@x", "N" + id), (salesman.str_username, salesman.str_name));
                Assert.True(db.access_link.Any(x => x.int_salesman == salesman.id && x.int_resource == company));
            }
        }

        [Fact]
        public void InvoicedWorkordersMarksCreatedAndCompletedOrdersNoLongerListedAsInvoiced()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // Creates an order tagged with external system "hantverksdata" so the job considers
            // it.
            Workorder order(string reference, WorkorderStatus status) { var w = Workorder.Create(company, x => { x.ExternalSystem = "hantverksdata"; x.ExternalReference = reference; }); w.SetStatus(status); return w; }
            Workorder gone = order("A", WorkorderStatus.HasBeenCompleted), listed = order("B", WorkorderStatus.HasBeenCompleted), created = order("C", WorkorderStatus.Ongoing), held = order("D", WorkorderStatus.OnHold);
            using (var db = Db()) { db.Workorder.Add(gone); db.Workorder.Add(listed); db.Workorder.Add(created); db.Workorder.Add(held); db.SaveChanges(); }
            // The API lists only B. A completed order and an ongoing order that are missing from
            // the list, A and C, are expected to become Invoiced. The listed order B is expected
            // as Completed, and the on-hold order D stays OnHold.
            Assert.True(Run(358, company, "[{\"OrderNumber\":\"B\"}]", new List<string>()).Changes);
            using (var db = Db())
                Assert.Equal((WorkorderStatus.Invoiced, WorkorderStatus.Completed, WorkorderStatus.Invoiced, WorkorderStatus.OnHold), (db.Workorder.Single(x => x.Id == gone.Id).Status,
                    db.Workorder.Single(x => x.Id == listed.Id).Status, db.Workorder.Single(x => x.Id == created.Id).Status, db.Workorder.Single(x => x.Id == held.Id).Status));
        }
    }
}

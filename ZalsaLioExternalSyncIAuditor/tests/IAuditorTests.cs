/*
 * Runs the iAuditor import and export jobs from end to end. Each test seeds rows under a random
 * company number and runs the job through Run against a LocalServer. It then checks the logged
 * requests and the stored work orders. Run builds the ExternalSyncConfig, and the container's
 * strategy picks the factory for it. Only list POSTs get the reply the test supplies; every other
 * request is answered with the JSON string "ok", so description and status PUTs always succeed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.IAuditor.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory) against a LocalServer
    /// standing in for the task API; every request is logged as "METHOD path auth body".</summary>
    public class IAuditorTests
    {
        /// <summary>
        /// Company numbers are drawn from 100000 upward, which makes it unlikely that one run's
        /// rows collide with another's.
        /// </summary>
        static readonly Random Rnd = new Random();
        /// <summary>
        /// Each block opens its own context, so the checks read what the job committed rather than
        /// what a seeding context still tracks.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        /// <summary>
        /// Shortcut for tests where every POST gets the same reply.
        /// </summary>
        static IExternalSyncResult Run(int type, int company, string reply, List<string> log) => Run(type, company, post => reply, log);

        /// <summary>reply gets the number of the POST (1 for the first) and answers it; null answers 500.</summary>
        static IExternalSyncResult Run(int type, int company, Func<int, string> reply, List<string> log)
        {
            // The handler may run on the server's threads, so the POST count is raised with
            // Interlocked and the log is locked.
            int posts = 0;
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                lock (log) log.Add($"{r.HttpMethod} {r.Url.AbsolutePath} {r.Headers["Authorization"]} {LocalServer.Body(c)}");
                // Only POSTs are counted and sent to reply. For example, the second list request
                // calls reply(2).
                var body = r.HttpMethod == "POST" ? reply(Interlocked.Increment(ref posts)) : "\"ok\"";
                // A null reply becomes status 500 with an empty body, so a request the test does
                // not expect fails the job instead of getting data.
                LocalServer.Reply(c, body == null ? 500 : 200, body ?? "");
            }))
            {
                // Parameter1 points the job at the local server. Parameter2 is sent as "Bearer
                // tok". Parameter4 is the text the first test expects as order number when no work
                // order exists for an action.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = company, Parameter1 = api.Url, Parameter2 = "tok",
                    Parameter4 = "saknas", Sync = DateTime.Today.AddDays(-1) };
                // Run finishes inside the using block, so the server is disposed only after the
                // job's last request.
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        /// <summary>
        /// One action as the list response carries it, always titled "Leak" with description "Old".
        /// The first test expects the site part before " - " as the working site, and the part
        /// after it to name the seeded project.
        /// </summary>
        static string Task(string id, string site) => "{\"task\":{\"task_id\":\"" + id + "\",\"title\":\"Leak\",\"description\":\"Old\",\"created_at\":\"2026-03-01T08:00:00Z\",\"site\":{\"name\":\"" + site + "\"}}}";

        [Fact]
        public void ImportStoresActionsOfKnownProjectsAndWritesTheOrderNumberBack()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            string known = Guid.NewGuid().ToString(), unknown = Guid.NewGuid().ToString();
            // The project number is the company number as text, which is the suffix of the known
            // action's site name.
            using (var db = Db()) { db.project.Add(new project { int_company = company, str_project = company.ToString(), time_created = DateTime.Now }); db.SaveChanges(); }
            var log = new List<string>();
            // The total of 2 matches the two actions sent, so one list page holds everything.
            Assert.True(Run(308, company, "{\"actions\":[" + Task(known, "North yard - " + company) + "," + Task(unknown, "Elsewhere") + "],\"total\":2}", log).Changes);

            // The first request is the list POST at offset 0, filtering on status ids and on
            // created_at from a lower bound.
            Assert.StartsWith("POST /tasks/v1/actions/list Bearer tok {\"offset\":0,\"filters\":[{\"status_id\":{\"operator\":\"IN\",\"value\":[", log[0]);
            Assert.Contains("{\"created_at\":{\"from\":{\"operator\":\"GTE\",\"value\":\"", log[0]);
            using (var db = Db())
            {
                // Single proves that exactly one work order was stored, so the action with the
                // unknown site created none.
                var wo = db.Workorder.Single(x => x.CompanyId == company);
                // The reference is "action_" plus the action id without hyphens, and the
                // description is the action's title.
                Assert.Equal(("action_" + known.Replace("-", ""), "North yard", "Leak"), (wo.ExternalReference, wo.WorkingSite, wo.Description));
                // The known action's description is its old text followed by " Ordernummer: " and
                // the new work order id.
                Assert.Contains($"PUT /tasks/v1/actions/{known}/description Bearer tok {{\"description\":\"Old Ordernummer: {wo.Id}\"}}", log);
            }
            // An action without a project still gets its description PUT, carrying the Parameter4
            // text instead of an id.
            Assert.Contains($"PUT /tasks/v1/actions/{unknown}/description Bearer tok {{\"description\":\"Old Ordernummer: saknas\"}}", log);
        }

        [Fact]
        public void ImportStopsPagingAtAnEmptyPageBelowTheReportedTotal()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            string id = Guid.NewGuid().ToString();
            using (var db = Db()) { db.project.Add(new project { int_company = company, str_project = company.ToString(), time_created = DateTime.Now }); db.SaveChanges(); }
            var log = new List<string>();
            // The service reports three actions but sends one; the next page is empty, and a third list request would get 500.
            Assert.True(Run(308, company, post => post == 1 ? "{\"actions\":[" + Task(id, "North yard - " + company) + "],\"total\":3}"
                : post == 2 ? "{\"actions\":[],\"total\":3}" : null, log).Changes);

            // Exactly two list POSTs are made: paging stops at the empty second page even though
            // total says 3, so the 500 reply is never requested.
            Assert.Equal(2, log.Count(x => x.StartsWith("POST /tasks/v1/actions/list")));
            using (var db = Db()) Assert.Equal("action_" + id.Replace("-", ""), db.Workorder.Single(x => x.CompanyId == company).ExternalReference);
        }

        [Fact]
        public void ExportSendsTheMappedStatusOfChangedOrdersOngoingOnesAsInProgress()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            string done = Guid.NewGuid().ToString(), ongoing = Guid.NewGuid().ToString(), invoiced = Guid.NewGuid().ToString();
            // Each order is marked with the iauditor system and an action reference, and is
            // modified a minute from now so it counts as changed.
            Workorder order(string id, WorkorderStatus status) { var w = Workorder.Create(company, x => { x.ExternalSystem = "iauditor"; x.ExternalReference = "action_" + id.Replace("-", ""); x.Modified = DateTime.Now.AddMinutes(1); }); w.SetStatus(status); return w; }
            using (var db = Db()) { db.Workorder.Add(order(done, WorkorderStatus.Completed)); db.Workorder.Add(order(ongoing, WorkorderStatus.Ongoing)); db.Workorder.Add(order(invoiced, WorkorderStatus.Invoiced)); db.SaveChanges(); }
            var log = new List<string>();
            Assert.True(Run(309, company, "", log).Changes);
            // The invoiced order sends nothing. OrderBy on Contains(ongoing) sorts false before
            // true, so the completed order's PUT comes first whatever order they were sent in.
            Assert.Equal(new[] { $"PUT /tasks/v1/actions/{done}/status Bearer tok {{\"status_id\":\"7223d809-553e-4714-a038-62dc98f3fbf3\"}}",
                $"PUT /tasks/v1/actions/{ongoing}/status Bearer tok {{\"status_id\":\"20ce0cb1-387a-47d4-8c34-bc6fd3be0e27\"}}" }, log.OrderBy(x => x.Contains(ongoing)));
        }
    }
}

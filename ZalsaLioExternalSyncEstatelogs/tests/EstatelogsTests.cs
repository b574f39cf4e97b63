/*
 * Each test uses a GUID-based external system name, so its workorders can be told apart from other
 * runs in the shared database. The tests check both the requests the job made and the workorder
 * rows it left. The reply function decides the API's answer from the request path.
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

namespace ZalsaLio.ExternalSync.Estatelogs.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for the service-request API; every request is logged as "METHOD path auth body".</summary>
    public class EstatelogsTests
    {
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        static IExternalSyncResult Run(int type, string system, List<string> log, Func<string, string> reply)
        {
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                // The handler can run on server threads, so the shared log list is locked while a
                // line is added.
                lock (log) log.Add($"{r.HttpMethod} {r.Url.PathAndQuery} {r.Headers["Authorization"]} {LocalServer.Body(c)}");
                LocalServer.Reply(c, 200, reply(r.Url.PathAndQuery));
            }))
            {
                // Parameter1 holds the API base URL and Parameter2 the token, which the log shows
                // sent as "Token tok". Parameter4 and Parameter5 both carry the test's system
                // name.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = 1, Status = 1, Parameter1 = api.Url, Parameter2 = "tok",
                    Parameter4 = system, Parameter5 = system, Created = DateTime.Now.AddHours(-1) };
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        [Fact]
        public void ImportReadsEveryPageOfNewRequestsIntoWorkorders()
        {
            string system = "es" + Guid.NewGuid().ToString("N"), a = "a" + system, b = "b" + system;
            string item(string id) => "{\"uuid\":\"" + id + "\",\"information\":{\"description\":\"Leak " + id + "\"},\"created\":{\"datetime\":\"2026-01-02T03:04:05\"},\"property\":{\"uuid\":\"p1\"}}";
            var log = new List<string>();
            // Every reply reports two pages. Page 1 returns request a and any other page returns
            // b, so two requests and two workorders show that both pages were read.
            Assert.True(Run(254, system, log, path => "{\"data\":[" + item(path.Contains("page=1") ? a : b) + "],\"meta\":{\"pages\":2}}").Changes);
            Assert.Equal(2, log.Count);
            // The second request must ask for page 2, filtered to new requests with a created-from
            // start.
            Assert.StartsWith("GET /service-requests/?page=2&status=new&createdDatetimeStart=", log[1]);
            Assert.Contains("Token tok", log[0]);
            using (var db = Db())
                Assert.Equal(new[] { "Leak " + a, "Leak " + b }, db.Workorder.Where(x => x.ExternalSystem == system).OrderBy(x => x.ExternalReference).Select(x => x.Description).ToList());
        }

        [Fact]
        public void ExportPostsChangedStatusWithTheLastTimeReportAsMessage()
        {
            string system = "es" + Guid.NewGuid().ToString("N");
            var wo = Workorder.Create(1, x => { x.ExternalSystem = system; x.ExternalReference = "sr1"; });
            // Invoiced is the changed status. The test expects it to be posted as "completed",
            // with the latest time report's description "Fixed" as the message.
            wo.SetStatus(WorkorderStatus.Invoiced);
            using (var db = Db())
            {
                db.Workorder.Add(wo); db.SaveChanges();
                db.TimeReport.Add(new TimeReport { WorkorderId = wo.Id, Status = 1, Date = DateTime.Now, Description = "Fixed" }); db.SaveChanges();
            }
            var log = new List<string>();
            Assert.True(Run(285, system, log, path => "{\"data\":{\"status\":\"completed\"}}").Changes);
            // Exactly one POST is expected, to the request named by ExternalReference sr1,
            // carrying the workorder id and transform_to_client_material set to true.
            Assert.Equal(new[] { "POST /service-requests/sr1/status-updates/ Token tok {\"message\":\"Fixed\",\"status\":\"completed\",\"workorder_id\":\"" + wo.Id + "\",\"transform_to_client_material\":true}" }, log);
        }
    }
}

/*
 * Tests that run jobs through the program's strategy: a receipt import that reads JSON files from
 * the folder in Parameter1, and a project export that posts to the API in Parameter1 with the key
 * in Parameter2. The import test checks the saved workorder and line, and that files move to
 * "processed" so a second run finds nothing. The export tests use a local HTTP server that fails
 * the project named "Bad". They check that each attempt leaves one ExternalSyncs row with or
 * without an error.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Briterix.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory for the config).</summary>
    public class BriterixTests
    {
        /// <summary>
        /// Random companies keep each test's rows and folder apart from other runs.
        /// </summary>
        static readonly Random Rnd = new Random();
        /// <summary>
        /// A new context per call; callers dispose it with using.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);
        static IExternalSyncResult Run(Core.Types.__ExternalSync.ExternalSyncConfig config) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();

        [Fact]
        public void ReceiptImportMakesACompletedOrderWithOneLinePerFileAndMovesTheFiles()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // A per-company temp folder, so parallel runs read different files.
            var dir = Path.Combine(Path.GetTempPath(), "briterix" + company);
            Directory.CreateDirectory(dir);
            // MachineId includes the company, so the expected ExternalReference is unique to this
            // run.
            File.WriteAllText(Path.Combine(dir, "r1.json"), "{\"WeightNumber\":\"W1\",\"MachineId\":\"M" + company + "\",\"MaterialId\":\"A1\",\"NetQuantity\":12.5,\"Adress\":\"Road 1\",\"Littera\":\"L1\"}");

            Assert.True(Run(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 253, Company = company, Parameter1 = dir }).Changes);

            // GetFiles lists only the top folder, so an empty result means the file left it.
            Assert.Empty(Directory.GetFiles(dir));
            Assert.True(File.Exists(Path.Combine(dir, "processed", "r1.json")));
            using (var db = Db())
            {
                var wo = db.Workorder.Single(x => x.CompanyId == company);
                // ExternalReference is MachineId and WeightNumber joined by "_", e.g.
                // "M123456_W1".
                Assert.Equal(("M" + company + "_W1", "Briterix", "Road 1", "L1", WorkorderStatus.Completed), (wo.ExternalReference, wo.ExternalSystem, wo.WorkingSite, wo.OrderMarking, wo.Status));
                var line = db.preinvoice_line_manual.Single(x => x.int_workorder == wo.Id);
                Assert.Equal(("A1", 12.5m), (line.str_article_no, line.dec_quantity));
            }
            // With no files left in the top folder, a second run reports no changes.
            Assert.False(Run(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 253, Company = company, Parameter1 = dir }).Changes);
            // Recursive delete also removes the "processed" subfolder.
            Directory.Delete(dir, true);
        }

        [Fact]
        public void ProjectExportPostsNewProjectsAsOrdersAndRecordsEachAttempt()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // The bad project has no str_project, and its working site "Bad" makes the server
            // answer 500.
            project good = new project { int_company = company, str_workingsite = "Site A", str_project = "P1", time_created = DateTime.Now },
                bad = new project { int_company = company, str_workingsite = "Bad", time_created = DateTime.Now };
            using (var db = Db()) { db.project.Add(good); db.project.Add(bad); db.SaveChanges(); }
            var log = new List<string>();
            IExternalSyncResult result;
            using (var api = new LocalServer(c =>
            {
                var body = LocalServer.Body(c);
                lock (log) log.Add(c.Request.Url.PathAndQuery + " " + body);
                // Only this path and key get 200, so the job must build the URL from Parameter1
                // plus "/setNewOrder.php" and Parameter2.
                LocalServer.Reply(c, c.Request.Url.PathAndQuery == "/api/setNewOrder.php?key=tok" && !body.Contains("Bad") ? 200 : 500, "\"ok\"");
            }))
                result = Run(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 295, Company = company, Parameter1 = api.Url + "api", Parameter2 = "tok" });

            Assert.True(result.Changes);
            // Adress and Project are both expected to carry the working site, and Littera the
            // project text.
            Assert.Contains(log, x => x.Contains("\"Adress\":\"Site A\"") && x.Contains("\"Project\":\"Site A\"") && x.Contains("\"Littera\":\"P1\""));
            using (var db = Db())
            {
                // One row per project is expected, matched by WriteBackId holding the project id.
                var posts = db.ExternalSyncs.Where(x => x.int_company == company).ToList();
                Assert.Null(posts.Single(x => x.WriteBackId == good.id.ToString()).str_error);
                Assert.Contains("500", posts.Single(x => x.WriteBackId == bad.id.ToString()).str_error);
            }
        }

        [Fact]
        public void ProjectExportOfAFactoryGivenOnlyTheProjectServiceRecordsEachAttempt()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            project good = new project { int_company = company, str_workingsite = "Site A", str_project = "P1", time_created = DateTime.Now },
                bad = new project { int_company = company, str_workingsite = "Bad", time_created = DateTime.Now };
            using (var db = Db()) { db.project.Add(good); db.project.Add(bad); db.SaveChanges(); }
            // The factory is built directly with only the project service, without the container.
            var factory = new Exports.Project.ExportProjectFactory(ProgramServices.Services.Value.GetRequiredService<Core.Services.Project.IProjectService>());
            using (var api = new LocalServer(c => LocalServer.Reply(c, LocalServer.Body(c).Contains("Bad") ? 500 : 200, "\"ok\"")))
                Assert.True(factory.Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 295, Company = company, Parameter1 = api.Url + "api", Parameter2 = "tok" }).Run().Changes);
            using (var db = Db())
            {
                var posts = db.ExternalSyncs.Where(x => x.int_company == company).ToList();
                Assert.Null(posts.Single(x => x.WriteBackId == good.id.ToString()).str_error);
                Assert.Contains("500", posts.Single(x => x.WriteBackId == bad.id.ToString()).str_error);
            }
        }
    }
}

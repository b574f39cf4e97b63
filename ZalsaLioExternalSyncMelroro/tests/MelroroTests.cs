/*
 * Runs the Melroro sync types 289 to 293 through the container's strategy. They run against a
 * second database on the same server and, for the file job, two LocalServer APIs. Each test tags
 * its rows with a fresh "me" plus GUID value, passed as Parameter4, so the assertions only see
 * rows from this run. The other installation is checked with raw SQL and this one through
 * Entities. The jobs covered are: import of filtered work orders, export of status changes and
 * certified time reports, comments in both directions, and files in both directions.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Melroro.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory). The other installation is a
    /// second database on the SQL Server stand-in (a non-https Parameter1 is its connection string); the file job's two
    /// REST APIs are LocalServers.</summary>
    public class MelroroTests
    {
        /// <summary>
        /// Uses the same server and credentials as the main connection string, with only the
        /// catalog changed to melroro_ext.
        /// </summary>
        static readonly string ExtDsn = new SqlConnectionStringBuilder(ProgramServices.Dsn) { InitialCatalog = "melroro_ext" }.ConnectionString;
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        /// <summary>
        /// Builds an active config (Status 1), created an hour ago, whose Parameters 1 to 3 point
        /// at the other database. The Melroro factories hand these on as API, username and
        /// password. Parameter4 names the external system. The caller may then override fields
        /// before the job runs.
        /// </summary>
        static IExternalSyncResult Run(int type, string system, Action<Core.Types.__ExternalSync.ExternalSyncConfig> set)
        {
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = 1, Status = 1, Parameter1 = ExtDsn, Parameter2 = "sa",
                Parameter3 = "x", Parameter4 = system, Created = DateTime.Now.AddHours(-1) };
            set?.Invoke(config);
            return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
        }

        /// <summary>Runs sql on the other installation; returns the first column of the first row.</summary>
        static int Ext(string sql, params object[] args)
        {
            using (var c = new SqlConnection(ExtDsn))
            using (var cmd = new SqlCommand(sql, c))
            {
                c.Open();
                // Arguments bind in order as @p0, @p1 and so on. Convert.ToInt32 lets one helper
                // return either a new SCOPE_IDENTITY id or a COUNT.
                for (var i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
                return Convert.ToInt32(cmd.ExecuteScalar());
            }
        }

        /// <summary>
        /// Inserts a work order on the other installation and returns its identity. orderType also
        /// fills all three project columns. A null description is passed as DBNull because a
        /// parameter whose value is plain null is not sent as SQL NULL.
        /// </summary>
        static int ExtWorkorder(int status, int orderType = 0, string description = null) => Ext(
            "INSERT INTO workorder (int_status, int_ordertype, str_description, int_project0, int_project1, int_project2, time_created, time_modified) VALUES (@p0, @p1, @p2, @p1, @p1, @p1, @p3, @p3); SELECT CAST(SCOPE_IDENTITY() AS INT)",
            status, orderType, (object)description ?? DBNull.Value, DateTime.Now);

        /// <summary>
        /// Creates a company 1 work order linked to the external id under the given system. It
        /// saves first so the order has an Id, then lets the caller add related rows or changes,
        /// and saves again.
        /// </summary>
        static Workorder Own(int extId, string system, Action<Entities, Workorder> add = null)
        {
            var wo = Workorder.Create(1, x => { x.ExternalSystem = system; x.ExternalReference = extId.ToString(); });
            using (var db = Db()) { db.Workorder.Add(wo); db.SaveChanges(); add?.Invoke(db, wo); db.SaveChanges(); }
            return wo;
        }

        [Fact]
        public void ImportCopiesTheOtherInstallationsNewWorkordersThatPassTheQueries()
        {
            var s = "me" + Guid.NewGuid().ToString("N");
            var orderType = new Random().Next(1000, int.MaxValue);
            // Two rows share the random order type; only the one with status 0 should pass the
            // filter.
            var a = ExtWorkorder(0, orderType, "a" + s);
            ExtWorkorder(5, orderType, "b" + s);
            // Parameter7 holds one condition per line: same order type, and status not 5. The
            // status 5 row is therefore skipped, and exactly one work order with the "a"
            // description comes over.
            Assert.True(Run(289, s, c => c.Parameter7 = $"workorder_ordertype = {orderType}{Environment.NewLine}workorder_status != 5").Changes);
            using (var db = Db())
                Assert.Equal(new[] { (a.ToString(), "a" + s) }, db.Workorder.Where(x => x.ExternalSystem == s).Select(x => new { x.ExternalReference, x.Description })
                    .AsEnumerable().Select(x => (x.ExternalReference, x.Description)).ToArray());
        }

        [Fact]
        public void ExportSetsTheChangedStatusAndItsTimeOnTheOtherInstallation()
        {
            var s = "me" + Guid.NewGuid().ToString("N");
            var ext = ExtWorkorder(6);
            // Completing this side's work order is the change the export must send.
            Own(ext, s, (db, wo) => wo.SetStatus(WorkorderStatus.Completed));
            Assert.True(Run(290, s, null).Changes);
            // Status 2 with time_status2 filled means both the status and its time were written on
            // the other side.
            Assert.Equal(1, Ext("SELECT COUNT(*) FROM workorder WHERE id = @p0 AND int_status = 2 AND time_status2 IS NOT NULL", ext));
        }

        [Fact]
        public void CommentsGoBothWaysMarkedAsWrittenBySync()
        {
            var s = "me" + Guid.NewGuid().ToString("N");
            var project = new Random().Next(1000, int.MaxValue);
            var ext = ExtWorkorder(0, project);
            // Adds a project row whose three numbers match the work order's project columns set by
            // ExtWorkorder.
            Ext("INSERT INTO project (int_project0, int_project1, int_project2) VALUES (@p0, @p0, @p0)", project);
            // Both seeded comments use type 8 and int_system 0. Their copies must arrive with
            // int_system 1 and ": " in front of the text.
            Ext("INSERT INTO comment (int_reference, int_type, time_date, str_comment, int_system) VALUES (@p0, 8, @p1, @p2, 0)", ext, DateTime.Now, "out" + s);
            var own = Own(ext, s, (db, wo) => db.comment.Add(new comment { int_reference = wo.Id, int_type = 8, time_date = DateTime.Now, str_comment = "in" + s, int_system = 0 }));
            Assert.True(Run(291, s, null).Changes);
            Assert.Equal(1, Ext("SELECT COUNT(*) FROM comment WHERE int_reference = @p0 AND str_comment = @p1 AND int_system = 1", ext, ": in" + s));
            using (var db = Db())
                Assert.Equal(1, db.comment.Count(x => x.int_reference == own.Id && x.str_comment == ": out" + s && x.int_system == 1));
        }

        [Fact]
        public void ExportAddsNewCertifiedTimeReportsToTheOtherInstallation()
        {
            var s = "me" + Guid.NewGuid().ToString("N");
            var ext = ExtWorkorder(0);
            Own(ext, s, (db, wo) => db.TimeReport.Add(new TimeReport { WorkorderId = wo.Id, Status = 1, Date = DateTime.Today, Modified = DateTime.Now, Description = "tr" + s }));
            // Parameter5 "7" must come out as int_salesman 7 on the copied time report.
            Assert.True(Run(292, s, c => c.Parameter5 = "7").Changes);
            Assert.Equal(1, Ext("SELECT COUNT(*) FROM timereport WHERE int_workorder = @p0 AND str_description = @p1 AND int_salesman = 7 AND int_status = 1", ext, "tr" + s));
        }

        [Fact]
        public void FilesNewOnEitherSideAreCopiedToTheOtherRenewingARejectedToken()
        {
            var s = "me" + Guid.NewGuid().ToString("N");
            var ext = new Random().Next(1000, int.MaxValue);
            var own = Own(ext, s);
            var (ownLog, extLog) = (new List<string>(), new List<string>());
            LocalServer Api(List<string> log, int id, string file, int rejects) => new LocalServer(c =>
            {
                var p = c.Request.Url.PathAndQuery;
                lock (log) log.Add($"{c.Request.HttpMethod} {p} {c.Request.Headers["Authorization"]} {LocalServer.Body(c)}");
                // The rejects counter only goes down for non-token paths. With 1, the first data
                // call fails once and a second token request follows.
                if (!p.StartsWith("/Authentication/token") && rejects-- > 0) LocalServer.Reply(c, 401, "");
                else LocalServer.Reply(c, 200, p.StartsWith("/Authentication/token") ? "{\"access_token\":\"t\",\"token_type\":\"Bearer\",\"expires_in\":3600}"
                    : p.Contains("modified-files") ? $"[{{\"path\":\"filer/{file}\",\"resourceId\":{id}}}]" : p.Contains("folder-structure") ? "{}" : file + " data");
            });
            // This side's API lists a.pdf on the own work order and rejects one call. The other
            // side's API lists b.pdf on the external id and rejects none.
            using (var ownApi = Api(ownLog, own.Id, "a.pdf", 1))
            using (var extApi = Api(extLog, ext, "b.pdf", 0))
                Assert.True(Run(293, s, c => { c.Parameter1 = extApi.Url; c.Parameter9 = ownApi.Url; c.Parameter10 = "u"; c.Parameter11 = "p"; }).Changes);
            // Each file must arrive on the opposite side, under that side's work order id, sent
            // with the bearer token.
            Assert.Contains(ownLog, x => x.StartsWith($"POST /workorder/{own.Id}/files/filer Bearer t") && x.Contains("b.pdf data"));
            Assert.Contains(extLog, x => x.StartsWith($"POST /workorder/{ext}/files/filer Bearer t") && x.Contains("a.pdf data"));
            Assert.Equal(2, ownLog.Count(x => x.StartsWith("POST /Authentication/token"))); // the rejected token was renewed
        }
    }
}

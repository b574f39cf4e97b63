/*
 * Exercises the project export end to end: it seeds two projects and a stored token under a random
 * company, resolves the exporter through the program's container, and runs it against a local HTTP
 * server. The server refreshes the token and accepts or rejects each project post. The assertions
 * then check the run's result, the server's request log and the token row the export rewrote.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Zendesk.Tests
{
    /// <summary>Runs the export as the program does (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for the helpdesk API.</summary>
    public class ZendeskTests
    {
        /// <summary>
        /// Each call opens a fresh context, so the final check reads what the export saved rather
        /// than entities still tracked by the seeding context.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        [Fact]
        public void ExportRefreshesTheTokenThenPostsEachProjectAndReportsTheOnesThatFail()
        {
            // A random company id keeps these rows apart from other runs on the shared database,
            // and every later query filters on it.
            int company = new Random().Next(100000, int.MaxValue);
            project good = new project { int_company = company, str_workingsite = "Site A", time_modified = DateTime.Now },
                bad = new project { int_company = company, str_workingsite = "Bad", time_modified = DateTime.Now };
            using (var db = Db())
            {
                db.project.Add(good); db.project.Add(bad);
                db.external_sync_token.Add(new external_sync_token { int_company = company, str_name = "Zendesk", str_data = "{\"access_token\":\"old\",\"refresh_token\":\"r1\"}", time_modified = DateTime.Now });
                db.SaveChanges();
            }
            var log = new List<string>();
            IExternalSyncResult result;
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                var body = LocalServer.Body(c);
                // Each request is logged as method, path with query, Authorization header and
                // body, which is the format the assertions match. The lock guards the list the
                // handler shares with the test.
                lock (log) log.Add($"{r.HttpMethod} {r.Url.PathAndQuery} {r.Headers["Authorization"]} {body}");
                // Only a refresh carrying r1 and the configured client id and secret gets new
                // tokens. Organization posts get 500 when the body contains Bad, and every other
                // request also gets 500.
                if (r.Url.PathAndQuery == "/oauth/tokens?grant_type=refresh_token&refresh_token=r1" && body.Contains("\"client_id\":\"id\",\"client_secret\":\"secret\""))
                    LocalServer.Reply(c, 200, "{\"access_token\":\"new\",\"refresh_token\":\"r2\",\"refresh_token_expires_in\":3600}");
                else
                    LocalServer.Reply(c, r.Url.AbsolutePath == "/api/v2/organizations/create_or_update.json" && !body.Contains("Bad") ? 200 : 500, "");
            }))
            {
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 299, Company = company, Parameter1 = api.Url, Parameter2 = "id", Parameter3 = "secret" };
                result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }

            Assert.True(result.Changes);
            Assert.Contains($"Error while exporting project {bad.id}", result.ReportError);
            Assert.DoesNotContain($"project {good.id}", result.ReportError);
            // Exactly one refresh is sent, carrying the old token, and the good project's post
            // then uses the new token.
            Assert.Single(log, x => x.StartsWith("POST /oauth/tokens") && x.Contains("Bearer old"));
            Assert.Contains(log, x => x.StartsWith("POST /api/v2/organizations/create_or_update.json Bearer new ")
                && x.Contains("{\"organization\":{\"external_id\":\"MELRORO-" + good.id + "\",\"name\":\"Site A\",\"domain_names\":[]"));
            using (var db = Db())
                Assert.Contains("\"access_token\":\"new\"", db.external_sync_token.Single(x => x.int_company == company).str_data);
        }
    }
}

/*
 * Runs the Entra user import (type 437) twice against one LocalServer that answers both token and
 * Graph requests. MELRORO_HOSTS redirects the two hosts to it. The first run reads the first delta
 * page and stores its nextLink in Parameter15 of the saved config row. The second run resumes from
 * that link and gets the last page, with an update, a removal and a deltaLink. Salesmen for the
 * random company and the stored link are then checked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Tests
{
    /// <summary>The import runs as the program runs it (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for Entra ID sign-in and Graph, the hosts fixed in EntraApi pointed at it by MELRORO_HOSTS.</summary>
    public class UsersSyncTests
    {
        [Fact]
        public void SyncImportsUsersThenFollowsTheStoredLinkUpdatingTheSameSalesmenAndDeletingRemovedOnes()
        {
            int company = new Random().Next(100000, int.MaxValue);
            string u = "u" + Guid.NewGuid(), m = "m" + Guid.NewGuid(), gone = "g" + Guid.NewGuid();
            var log = new List<string>();
            using (var graph = new LocalServer(c =>
            {
                var url = c.Request.Url.PathAndQuery;
                lock (log) log.Add($"{c.Request.HttpMethod} {url} {c.Request.Headers["Authorization"]}");
                // Responses are chosen by URL. The $skiptoken check must come before the
                // users/delta check, because the next-page URL also contains users/delta.
                LocalServer.Reply(c, 200, url.Contains("/oauth2/") ? "{\"access_token\":\"T\"}"
                    : url.Contains("$skiptoken") ? "{\"@odata.deltaLink\":\"d2\",\"value\":[{\"id\":\"" + u + "\",\"displayName\":\"Ann Berg\",\"userPrincipalName\":\"ann@x.se\"},{\"id\":\"" + gone + "\",\"@removed\":{\"reason\":\"deleted\"}}]}"
                    : url.Contains("users/delta") ? "{\"@odata.nextLink\":\"" + c.Request.Url.GetLeftPart(UriPartial.Path) + "?$skiptoken=1\",\"value\":[{\"id\":\"" + u + "\",\"displayName\":\"Ann\",\"userPrincipalName\":\"ann@x.se\",\"accountEnabled\":false},{\"id\":\"" + m + "\",\"displayName\":\"Boss\"},{\"id\":\"" + gone + "\",\"displayName\":\"Gone\"}]}"
                    : url.Contains("$expand=manager") ? "{\"value\":[{\"id\":\"" + u + "\",\"manager\":{\"id\":\"" + m + "\"}}]}"
                    : "{\"value\":[]}");
            }))
            {
                // Sets the variable for the whole process, so every host lookup in this run
                // reaches the LocalServer.
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", $"login.microsoftonline.com={graph.Url},graph.microsoft.com={graph.Url}");
                // The config row must exist, because the run writes the next link into its
                // str_parameter15, which is then read back by id.
                var row = new EntityFramework.ExternalSyncConfig { int_company = company, int_resourcetype = 437 };
                using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn)) { db.ExternalSyncConfigs.Add(row); db.SaveChanges(); }
                var strategy = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>();
                // Parameter1 becomes the first path segment of the token request, as log[0] shows.
                // Parameter15 is the link to resume from, null on the first run.
                Core.Types.__ExternalSync.ExternalSyncConfig Config(string link) => new Core.Types.__ExternalSync.ExternalSyncConfig
                    { Id = row.id, ResourceType = 437, Company = company, Parameter1 = "ten", Parameter2 = "cid", Parameter3 = "sec", Parameter4 = "1", Parameter15 = link };

                Assert.True(strategy.Create(Config(null)).Run().Changes);
                string next;
                using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn)) next = db.ExternalSyncConfigs.Single(x => x.id == row.id).str_parameter15;
                // After one run the stored link is the first page's nextLink, not a deltaLink.
                Assert.EndsWith("/v1.0/users/delta?$skiptoken=1", next);
                Assert.True(strategy.Create(Config(next)).Run().Changes);

                Assert.Equal("POST /ten/oauth2/v2.0/token ", log[0]);
                // Every Graph call carries the token from the token response.
                Assert.All(log.Where(x => !x.Contains("oauth2")), x => Assert.EndsWith(" Bearer T", x));
                using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
                {
                    var users = db.salesman.Where(x => x.int_company == company).ToList();
                    var ann = users.Single(x => x.str_external_id == u);
                    // The name comes from the later page; status is 0 and the external system is
                    // MicrosoftEntra.
                    Assert.Equal(("Ann Berg", "ann@x.se", 0, "MicrosoftEntra"), (ann.str_name, ann.str_username, ann.int_status, ann.str_external_system));
                    Assert.Null(ann.int_supervisor); // the manager lacks salesmansupervisor access
                    // The removed user's salesman row stays but is flagged as deleted.
                    Assert.Equal(1, users.Single(x => x.str_external_id == gone).int_deleted);
                    // The final deltaLink replaces the stored nextLink.
                    Assert.Equal("d2", db.ExternalSyncConfigs.Single(x => x.id == row.id).str_parameter15);
                }
            }
        }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Xunit;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api;
using ZalsaLio.ExternalSync.MicrosoftEntra.Repository;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Tests
{
    /// <summary>The Graph and sign-in hosts are fixed in EntraApi with no setting, so the sync runs with the container's services
    /// and an HttpClient whose handler answers those URLs in-process (nothing leaves the machine).</summary>
    public class UsersSyncTests
    {
        class Graph : HttpMessageHandler
        {
            public readonly List<string> Log = new List<string>();
            public Func<string, string> Reply;
            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage r, CancellationToken ct)
            {
                Log.Add($"{r.Method} {r.RequestUri} {r.Headers.Authorization}");
                return Task.FromResult(new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(Reply(r.RequestUri.ToString())) });
            }
        }

        [Fact]
        public void FullSyncImportsUsersDeletesRemovedOnesAndStoresTheNextLink()
        {
            var services = ProgramServices.Services.Value;
            int company = new Random().Next(100000, int.MaxValue);
            string u = "u" + Guid.NewGuid(), m = "m" + Guid.NewGuid(), gone = "g" + Guid.NewGuid(), next = "https://graph.microsoft.com/v1.0/users/delta?$skiptoken=" + company;
            var row = new EntityFramework.ExternalSyncConfig { int_company = company, int_resourcetype = 437 };
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                db.ExternalSyncConfigs.Add(row);
                db.salesman.Add(new Salesman { int_company = company, str_external_id = gone, str_external_system = "MicrosoftEntra", int_deleted = 0 });
                db.SaveChanges();
            }
            var config = UsersSyncConfig.Create(new Core.Types.__ExternalSync.ExternalSyncConfig { Id = row.id, Company = company, Parameter1 = "ten", Parameter2 = "cid", Parameter3 = "sec", Parameter4 = "1" });
            var graph = new Graph { Reply = url =>
                url.Contains("/oauth2/") ? "{\"access_token\":\"T\"}"
                : url.Contains("users/delta") ? "{\"@odata.nextLink\":\"" + next + "\",\"value\":[{\"id\":\"" + u + "\",\"displayName\":\"Ann\",\"userPrincipalName\":\"ann@x.se\",\"accountEnabled\":false},{\"id\":\"" + m + "\",\"displayName\":\"Boss\"},{\"id\":\"" + gone + "\",\"@removed\":{\"reason\":\"deleted\"}}]}"
                : url.Contains("$expand=manager") ? "{\"value\":[{\"id\":\"" + u + "\",\"manager\":{\"id\":\"" + m + "\"}}]}"
                : "{\"value\":[]}" };
            var sync = new UsersSync(services.GetRequiredService<ILogger<UsersSync>>(), config, services.GetRequiredService<IUsersRepository>(),
                new EntraApi(new HttpClient(graph), config), services.GetRequiredService<ISalesmanImportService>());

            Assert.True(sync.Run().Changes);

            Assert.Equal("POST https://login.microsoftonline.com/ten/oauth2/v2.0/token ", graph.Log[0]);
            Assert.All(graph.Log.Skip(1), x => Assert.EndsWith(" Bearer T", x));
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var users = db.salesman.Where(x => x.int_company == company).ToList();
                var ann = users.Single(x => x.str_external_id == u);
                Assert.Equal(("Ann", "ann@x.se", "ann@x.se", 2, "MicrosoftEntra"), (ann.str_name, ann.str_email, ann.str_username, ann.int_status, ann.str_external_system));
                Assert.Null(ann.int_supervisor); // the manager lacks salesmansupervisor access
                Assert.Equal(1, users.Single(x => x.str_external_id == gone).int_deleted);
                Assert.Equal(next, db.ExternalSyncConfigs.Single(x => x.id == row.id).str_parameter15);
            }
        }
    }
}

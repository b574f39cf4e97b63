/*
 * Drives HttpInvokeSync end to end against a local server and a live database. The server first
 * answers the admin lookup of the API URL with a base that points back at itself. It then records
 * each invoke-sync id and holds every request until the test releases it. The test checks which
 * configs are accepted, that a running config is not sent twice, and that a 500 reply is written
 * to the row's str_syncerror. It also checks that a config runs again once its first run is over.
 */
using System.Collections.Concurrent;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Infrastructure.ExternalSync;

namespace ZalsaLio.InvokeSync.Tests
{
    public class HttpInvokeSyncTests
    {
        [Fact]
        public void EligibleConfigsGoToTheApiOnceAtATimeAndFailuresAreRecorded()
        {
            // A real row, since the failure is read back from the table; its id is the one the
            // server answers with 500.
            var failing = Db.Insert("external_sync_config", "int_group,int_status", Db.Random.Next(), 1);
            var ids = new ConcurrentQueue<int>();
            using var held = new ManualResetEventSlim();
            using var release = new ManualResetEventSlim();
            LocalServer server = null;
            // The server variable is assigned before the handler can run, so the handler can read
            // server.Url to build its reply.
            using var _ = server = new LocalServer(c =>
            {
                if (c.Request.Url.AbsolutePath == "/admin/api/MelroroSystem/S1/api-url")
                {
                    LocalServer.Reply(c, 200, $"{{\"systemBaseApiUrl\":\"{server.Url}api\"}}");
                    return;
                }
                Assert.Equal("POST /api/v1/sync/commands/invoke-sync", c.Request.HttpMethod + " " + c.Request.Url.AbsolutePath);
                // The first integer in the body is taken as the config id; the optional minus sign
                // lets -1 be recorded.
                var id = int.Parse(Regex.Match(LocalServer.Body(c), @"-?\d+").Value);
                ids.Enqueue(id);
                held.Set();
                // Blocks this request until the test releases it, at most 10 seconds, so the run
                // stays in progress while the test probes it.
                release.Wait(10000);
                LocalServer.Reply(c, id == failing ? 500 : 200, "{}");
            });
            var options = new SystemOptions { ApiAdmin = server.Url + "admin", SystemId = "S1", DatabaseConnectionString = Db.Dsn };
            var clients = new ServiceCollection().AddHttpClient().BuildServiceProvider().GetRequiredService<IHttpClientFactory>();
            var sync = new HttpInvokeSyncFactory(clients, NullLogger<HttpInvokeSync>.Instance, options, new ExternalSyncConfigRepository(options)).Create();
            // Id -1 has no row in the table.
            var vatan = new ExternalSyncConfig { Id = -1, ResourceType = (int)ExternalSyncType.VatanSoftItem };

            // A type-1 config without an Api value is expected to be refused, while the later
            // type-1 config with Api 1 is accepted.
            Assert.False(sync.TryInvoke(new ExternalSyncConfig { Id = -2, ResourceType = 1 }));
            Assert.True(sync.TryInvoke(vatan));
            Assert.True(held.Wait(10000));
            Assert.True(sync.TryInvoke(vatan)); // still running: not sent again
            // The pause gives a duplicate send time to reach the server, where it would show up as
            // an extra id.
            Thread.Sleep(300);
            release.Set();
            Assert.True(sync.TryInvoke(new ExternalSyncConfig { Id = failing, ResourceType = 1, Api = 1 }));
            // The failure is recorded in the background, so the column is polled for up to 10
            // seconds.
            Assert.True(SpinWait.SpinUntil(() => Db.Scalar("select str_syncerror from external_sync_config where id = @p0", failing) != null, 10000));
            Assert.StartsWith("Unexpected status: InternalServerError", (string)Db.Scalar("select str_syncerror from external_sync_config where id = @p0", failing));
            // Retries every 50 ms, at most 100 times, until a third id has arrived.
            for (var i = 0; i < 100 && ids.Count < 3; i++, Thread.Sleep(50))
                sync.TryInvoke(vatan); // runs again once the first run is over
            // The order -1, failing, -1 shows the repeat of -1 came only after its first run
            // ended.
            Assert.Equal(new[] { -1, failing, -1 }, ids.Take(3));
        }
    }
}

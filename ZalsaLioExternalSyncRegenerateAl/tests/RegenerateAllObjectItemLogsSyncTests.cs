/*
 * Checks the job that regenerates an object item's logs. It seeds one scheduled item, runs the job
 * against a LocalServer and then reads the logs back day by day. A 200 reply to the posted command
 * expects the logs to be left untouched. A 404 expects the job to rebuild the unperformed logs
 * from the schedule itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs.Tests
{
    public class RegenerateAllObjectItemLogsSyncTests : IHttpClientFactory
    {
        public HttpClient CreateClient(string name) => new HttpClient();

        // An item of an active project checked every 7th day from 1 to 15 Jan 2025 (due 2 days later),
        // with a performed log on the 1st and unperformed ones on the 2nd and 8th. The admin API
        // stand-in points at itself as the system's API, which answers the regenerate command with
        // commandStatus. Returns the item, the commands posted and its logs afterwards.
        (int, List<string>, List<string>) Run(int commandStatus)
        {
            var item = Db.Insert("objectitem", "int_objectitemtype, int_intervaltype, int_interval, int_weekdays, time_from, time_to, int_due_in_days",
                Db.Insert("object_value", "int_no", 2), 1, 7, 0, new DateTime(2025, 1, 1), new DateTime(2025, 1, 15), 2);
            Db.Insert("project_objectitem", "int_project, int_objectitem", Db.Insert("project", "int_status", 1), item);
            foreach (var (day, status) in new[] { (1, 1), (2, 0), (8, 0) })
                Db.Insert("object_item_log", "int_objectitem, int_status, time_interval", item, status, new DateTime(2025, 1, day));
            var commands = new List<string>();
            // Declared before the handler so the GET reply can read server.Url once the server
            // exists.
            LocalServer server = null;
            using (server = new LocalServer(c =>
            {
                // The lock guards commands because the handler can run off the test thread.
                if (c.Request.HttpMethod == "GET") LocalServer.Reply(c, 200, $"{{\"systemBaseApiUrl\":\"{server.Url}\"}}");
                else { lock (commands) commands.Add(c.Request.Url.AbsolutePath + " " + LocalServer.Body(c)); LocalServer.Reply(c, commandStatus, "{}"); }
            }))
            {
                var factory = new RegenerateAllObjectItemLogsSyncFactory(new SystemOptions { DatabaseConnectionString = Db.Dsn, ApiAdmin = server.Url, SystemId = "1" }, this, NullLogger<RegenerateAllObjectItemLogsSync>.Instance);
                Assert.False(factory.AppliesTo(new ExternalSyncConfig { ResourceType = 353 }));
                Assert.True(factory.AppliesTo(new ExternalSyncConfig { ResourceType = 435 }));
                factory.Create(new ExternalSyncConfig()).Run();
            }
            var logs = new List<string>();
            // Each row reads as the status, a space, then time_due as yyyy-mm-dd, or nothing when
            // it is null. A day without a log gives no string and is skipped.
            for (var day = 1; day <= 15; day++)
                if (Db.Scalar("select cast(int_status as nvarchar) + ' ' + isnull(convert(nvarchar, time_due, 23), '') from object_item_log where int_objectitem = @p0 and convert(nvarchar, time_interval, 23) = @p1", item, $"2025-01-{day:00}") is string s)
                    logs.Add(day + ": " + s);
            // Fails if a log lies outside days 1 to 15 or two logs share a day, since neither
            // would be counted in logs.
            Assert.Equal(logs.Count, Db.Scalar("select count(*) from object_item_log where int_objectitem = @p0", item));
            return (item, commands, logs);
        }

        [Fact]
        public void TheSystemsApiIsAskedToRegenerateTheLogsOfScheduledItems()
        {
            var (item, commands, logs) = Run(200);

            Assert.Contains(commands, c => c.StartsWith("/v1/object-item/commands/generate-logs-for-items ") && c.Contains("\"Regenerate\":true") && c.Contains(item.ToString()));
            Assert.Equal(new[] { "1: 1 ", "2: 0 ", "8: 0 " }, logs);
        }

        [Fact]
        public void WithoutTheApiCommandUnperformedLogsAreMadeAgainFromTheSchedule()
        {
            var (_, _, logs) = Run(404);

            // From day 1, every 7 days gives days 1, 8 and 15, each due 2 days later on days 10
            // and 17. The performed day 1 log stays as it was, and the off-schedule day 2 log is
            // gone.
            Assert.Equal(new[] { "1: 1 ", "8: 0 2025-01-10", "15: 0 2025-01-17" }, logs);
        }
    }
}

/*
 * Runs the Quarato cabinet configuration export and log import against one loopback server that
 * plays both the cabinet API and the backend, with the factories built directly rather than taken
 * from a container. The tests check the posted cabinet file, the commands forwarded per log type,
 * the per-cabinet sync key, and which failures stop a run.
 */
using System;
using System.Collections.Generic;
using Melroro.Tests;
using Serilog.Core;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Quarato.Export.Configuration;
using ZalsaLio.ExternalSync.Quarato.Import.Logs;

namespace ZalsaLio.ExternalSync.Quarato.Tests
{
    public class QuaratoTests
    {
        /// <summary>One loopback server stands in for both the cabinet API (/q/) and the backend (/v/, API-KEY k).</summary>
        static IExternalSyncResult Run(int type, Func<string, string, string> reply, List<string> calls, string syncKey = null)
        {
            // Backend paths without API-KEY k, and paths that reply returns null for, get 404; a
            // reply of "400" becomes status 400, anything else 200 with that body.
            var server = new LocalServer(c =>
            {
                var path = c.Request.Url.PathAndQuery;
                var body = LocalServer.Body(c);
                string answer;
                lock (calls) { calls.Add(c.Request.HttpMethod + " " + path + " " + body); answer = path.StartsWith("/v/") && c.Request.Headers["API-KEY"] != "k" ? null : reply(path, body); }
                LocalServer.Reply(c, answer == null ? 404 : answer == "400" ? 400 : 200, answer ?? "");
            });
            // Parameter1 to 3 address the cabinet API with user u and password p, Parameter4 and 5
            // the backend; SyncKey is passed through unchanged.
            var config = new ExternalSyncConfig { ResourceType = type, SyncKey = syncKey, Parameter1 = server.Url + "q/", Parameter2 = "u", Parameter3 = "p", Parameter4 = server.Url + "v/", Parameter5 = "k" };
            // Array.Find takes the first factory whose AppliesTo accepts the type; with none,
            // Create is called on null.
            var factories = new IExternalSyncFactory[] { new ConfigurationExportFactory(Logger.None), new LogImportFactory(Logger.None) };
            using (server)
                return Array.Find(factories, f => f.AppliesTo(config)).Create(config).Run();
        }

        [Fact]
        public void ConfigurationExportPostsEachCabinetWithAdminsFirstAndKeyPositions()
        {
            var calls = new List<string>();
            // Admin 1 comes first with UserType 1 and only position 7 (tag B); user 1 in the users
            // list is dropped as already present; user 5's tags A, B, A, Z give positions 3 and 7
            // once each, Z having no key. The cabinet's AlcoholLockFrequency 0.5 is not copied to
            // users.
            var result = Run(324, (path, body) =>
                path == "/v/key-cabinet" ? "[{\"Idcab\":\"cab1\",\"Name\":\"C\",\"AlcoholLockFrequency\":0.5}]"
                : path == "/v/key-cabinet/cab1/keys" ? "[{\"Position\":3,\"Name\":\"K3\",\"Tag\":\"A\",\"KeyNumber\":1},{\"Position\":7,\"Name\":\"K7\",\"Tag\":\"B\",\"KeyNumber\":2}]"
                : path == "/v/key-cabinet/cab1/admins" ? "[{\"UserNo\":1,\"Name\":\"Admin\",\"KeyTagAccesses\":[\"B\"]}]"
                : path == "/v/key-cabinet/cab1/users" ? "[{\"UserNo\":1,\"Name\":\"Same\",\"KeyTagAccesses\":[]},{\"UserNo\":5,\"Name\":\"U\",\"KeyTagAccesses\":[\"A\",\"B\",\"A\",\"Z\"]}]"
                : path == "/q/v2/cabinetfiles" ? "" : null, calls);

            Assert.True(result.Changes);
            var file = calls.Find(x => x.StartsWith("POST /q/v2/cabinetfiles"));
            Assert.Contains("\"Users\":[{\"UserNo\":1,\"Name\":\"Admin\",\"Tag\":null,\"UserType\":1,\"AlcoholLockFrequency\":0.0,\"AccessibleKeysPositions\":[7]},"
                + "{\"UserNo\":5,\"Name\":\"U\",\"Tag\":null,\"UserType\":0,\"AlcoholLockFrequency\":0.0,\"AccessibleKeysPositions\":[3,7]}]", file);
            Assert.Contains("cab1", file);
        }

        [Fact]
        public void LogImportForwardsLogsSinceTheSyncKeyAndKeepsTheHighestId()
        {
            var calls = new List<string>();
            // From key 5: log 9 (type 11) checks out key A, log 6 with an empty key tag sends
            // nothing, log 7 (type 10) checks in despite the 400, log 8 (type 14) reports a failed
            // alcotest, log 5 an illegal opening, and log 4 (type 9) nothing.
            var result = Run(325, (path, body) =>
                path == "/v/key-cabinet" ? "[{\"Idcab\":\"cab1\"}]"
                : path == "/q/v2/cabinets/cab1/logs?IdFrom=5" ? "[{\"Id\":9,\"LogType\":11,\"KeyTag\":\"A\",\"UserTag\":\"b1\"},{\"Id\":6,\"LogType\":11,\"KeyTag\":\"\"},"
                    + "{\"Id\":7,\"LogType\":10,\"KeyTag\":\"A\"},{\"Id\":8,\"LogType\":14,\"UserTag\":\"b2\"},{\"Id\":5,\"LogType\":5},{\"Id\":4,\"LogType\":9}]"
                : path == "/v/key-cabinet/commands/check-in-key" ? "400"
                : path.StartsWith("/v/key-cabinet/commands/") ? "" : null, calls, "5");

            Assert.True(result.Changes);
            // The new sync key maps each cabinet to its highest log id, 9 here.
            Assert.Equal("{\"cab1\":9}", result.SyncKey);
            // "POST /v/key-cabinet/commands/" is 29 characters, and the length stops one short of
            // the brace to drop the space before the body.
            var commands = calls.FindAll(x => x.StartsWith("POST /v/key-cabinet/commands/")).ConvertAll(x => x.Substring(29, x.IndexOf('{') - 30));
            Assert.Equal(new[] { "check-out-key", "check-in-key", "alcotest-fail", "illegal-opening" }, commands);
            Assert.Contains(calls, x => x.Contains("check-out-key") && x.Contains("\"KeycardTag\":\"A\",\"SalesmanBadge\":\"b1\""));
        }

        /// <summary>Cabinet 1's log 7 comes in after cabinet 1 was read and before cabinet 2's log 8 is read: the next run reads cabinet 1 from 6.</summary>
        [Fact]
        public void LogImportReadsEachCabinetOnFromItsOwnHighestId()
        {
            var calls = new List<string>();
            var first = Run(325, (path, body) =>
                path == "/v/key-cabinet" ? "[{\"Idcab\":\"cab1\"},{\"Idcab\":\"cab2\"}]"
                : path == "/q/v2/cabinets/cab1/logs?IdFrom=5" ? "[{\"Id\":6,\"LogType\":9}]"
                : path == "/q/v2/cabinets/cab2/logs?IdFrom=5" ? "[{\"Id\":8,\"LogType\":9}]" : null, calls, "5");
            // The second run starts from the first run's key, so cab1 is read from 6 and cab2 from
            // 8, not both from 8.
            Run(325, (path, body) => path == "/v/key-cabinet" ? "[{\"Idcab\":\"cab1\"},{\"Idcab\":\"cab2\"}]" : path.StartsWith("/q/") ? "[]" : null, calls, first.SyncKey);

            Assert.Contains("GET /q/v2/cabinets/cab1/logs?IdFrom=6 ", calls);
            Assert.Contains("GET /q/v2/cabinets/cab2/logs?IdFrom=8 ", calls);
        }

        [Fact]
        public void LogImportStopsOnAnUnlistedLogTypeAndOnAFailedAlcotestPost()
        {
            // An unlisted LogType 0 and a 400 on alcotest-fail both throw out of Run.
            Assert.Throws<ArgumentOutOfRangeException>(() => Run(325, (path, body) => path == "/v/key-cabinet" ? "[{\"Idcab\":\"c\"}]" : path.StartsWith("/q/") ? "[{\"Id\":1,\"LogType\":0}]" : null, new List<string>()));
            Assert.Throws<ValbeTra.ValbeTraException>(() => Run(325, (path, body) => path == "/v/key-cabinet" ? "[{\"Idcab\":\"c\"}]" : path.StartsWith("/q/") ? "[{\"Id\":1,\"LogType\":14}]" : path.EndsWith("alcotest-fail") ? "400" : null, new List<string>()));
        }
    }
}

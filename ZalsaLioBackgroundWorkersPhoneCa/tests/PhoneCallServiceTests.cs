/*
 * Places queued phone calls against a local server that answers for the call API, then checks
 * which requests went out and what the database recorded. Three rows are queued: one due a minute
 * ago, one with no execute-after time and one due in an hour. The server accepts only the first
 * number, so the second call is attempted but refused, and the third is never placed because it is
 * not yet due.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Web;
using Melroro.Tests;
using Xunit;
using ZalsaLio.BackgroundWorkers.PhoneCall.Clients;
using ZalsaLio.BackgroundWorkers.PhoneCall.Services;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.SentPhoneCall;
using ZalsaLio.Infrastructure.UnsentPhoneCall;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Tests
{
    // The 46elks host is fixed in the client; MELRORO_HOSTS points it at a LocalServer that takes calls to numbers it
    // knows and refuses the others (400), answering in the case the client reads.
    public class PhoneCallServiceTests
    {
        [Fact]
        public async Task DueCallsArePlacedAndMarkedExecutedFailedAndLaterOnesStayQueued()
        {
            // A seven-digit random number keeps this test's rows and phone numbers apart from rows
            // left by other runs.
            var u = Db.Random.Next(1000000, 9999999);
            var calls = new List<System.Collections.Specialized.NameValueCollection>();
            using (var api = new LocalServer(c =>
            {
                var form = HttpUtility.ParseQueryString(LocalServer.Body(c));
                lock (calls) calls.Add(form);
                if (c.Request.Url.AbsolutePath != "/a1/calls" || form["to"] != "+46" + u) LocalServer.Reply(c, 400, "Invalid to number");
                else LocalServer.Reply(c, 200, "{\"Id\":\"c1\",\"State\":\"ongoing\",\"From\":\"" + form["from"] + "\",\"To\":\"" + form["to"] + "\",\"Direction\":\"outgoing\"}");
            }))
            {
                // The variable is set for the whole process and is not reset when the test ends.
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", "api.46elks.com=" + api.Url);
                int Add(string number, DateTime? after) => Db.Insert("phonecall", "str_number, str_callbackurl, time_executeafter", number, "http://cb/" + u, after);
                // The 0046 prefix is expected to reach the API as +46, and that is the only number
                // the server accepts.
                var ok = Add("0046" + u, DateTime.Now.AddMinutes(-1));
                var failed = Add("0047" + u, null);
                var later = Add("0048" + u, DateTime.Now.AddHours(1));
                var options = new SystemOptions { DatabaseConnectionString = Db.Dsn };

                await new PhoneCallService(new SentPhoneCallRepository(options), new UnsentPhoneCallRepository(options), new PhoneCallClient46elks()).SendPhoneCallAsync();

                var placed = calls.Find(f => f["to"] == "+46" + u);
                // The start callback and the hang-up callback both carry the row's callback URL.
                Assert.Equal(("+46700000000", "http://cb/" + u, "http://cb/" + u, "60"), (placed["from"], placed["voice_start"], placed["whenhangup"], placed["timeout"]));
                Assert.Contains(calls, f => f["to"] == "+47" + u);
                Assert.DoesNotContain(calls, f => f["to"] == "+48" + u);
                Assert.Contains("\"State\":\"ongoing\"", (string)Db.Scalar("select str_responsedata from phonecall where id = @p0 and time_executed is not null", ok));
                Assert.Equal(0, Db.Scalar("select count(*) from phonecall where id in (@p0, @p1) and time_executed is not null", failed, later));
            }
        }
    }
}

/*
 * Sends queued text messages through a local server that answers for the SMS API, then checks each
 * request's path and form fields and the status stored for each row. Every message gets a random
 * suffix so that requests can be matched back to their rows. The server echoes to and token in
 * lowercase JSON and fails only the message marked fail. The stored status is checked with
 * capitalised keys, so the service rewrites the response rather than storing it verbatim.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Web;
using Melroro.Tests;
using Xunit;
using ZalsaLio.BackgroundWorkers.Sms.Clients;
using ZalsaLio.BackgroundWorkers.Sms.Services;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.SentSms;
using ZalsaLio.Infrastructure.UnsentSms;

namespace ZalsaLio.BackgroundWorkers.Sms.Tests
{
    // The 46elks host is fixed in the client; MELRORO_HOSTS points it at a LocalServer that answers each send with its
    // fields and refuses a message it is told to fail (500).
    public class SmsServiceTests
    {
        [Fact]
        public async Task QueuedTextsGoOneOrTwoWayByReplyUrlAndAreMarkedSentUnlessTheSendFailed()
        {
            var u = Db.Random.Next().ToString();
            var posts = new List<(string path, System.Collections.Specialized.NameValueCollection form)>();
            using (var api = new LocalServer(c =>
            {
                var form = HttpUtility.ParseQueryString(LocalServer.Body(c));
                lock (posts) posts.Add((c.Request.Url.AbsolutePath, form));
                if (form["message"] == "fail" + u) LocalServer.Reply(c, 500, "");
                else LocalServer.Reply(c, 200, "{\"id\":\"s1\",\"status\":\"created\",\"to\":\"" + form["to"] + "\",\"token\":\"" + form["token"] + "\"}");
            }))
            {
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", "api.46elks.com=" + api.Url);
                int Add(string message, int type, string replyUrl) => Db.Insert("sms", "str_sms_from, str_sms_number, str_sms_message, int_sms_type, str_callbackurl", "Me", "0701", message, type, replyUrl);
                // Type 0 with no reply URL is the plain one-way send, while the type 1 row is
                // never posted at all.
                var oneWay = Add("one" + u, 0, null);
                var twoWay = Add("two" + u, 0, "http://reply/");
                var failed = Add("fail" + u, 0, "");
                var binary = Add("bin" + u, 1, null);
                // This row gives its number in 00 form and must arrive as +46701234567, while the
                // other rows use 0701, which arrives as 701.
                Db.Insert("sms", "str_sms_from, str_sms_number, str_sms_message, int_sms_type", "Me", "0046701234567", "intl" + u, 0);
                var options = new SystemOptions { DatabaseConnectionString = Db.Dsn };

                await new SmsService(new SentSmsRepository(options), new UnsentSmsRepository(options), new SmsClient46elks()).SendSmsAsync();

                var sent = posts.Find(x => x.form["message"] == "one" + u);
                Assert.Equal(("/a1/sms", "Me", "701", "no"), (sent.path, sent.form["from"], sent.form["to"], sent.form["dryrun"]));
                var reply = posts.Find(x => x.form["message"] == "two" + u);
                // A reply URL moves the post to the conversations path and sends the row id as the
                // token.
                Assert.Equal(("/a1/conversations", "701", twoWay.ToString(), "http://reply/"), (reply.path, reply.form["to"], reply.form["token"], reply.form["reply_url"]));
                Assert.Equal("+46701234567", posts.Find(x => x.form["message"] == "intl" + u).form["to"]);
                Assert.DoesNotContain(posts, x => x.form["message"] == "bin" + u);
                Assert.Contains("\"Status\":\"created\"", (string)Db.Scalar("select str_sms_status from sms where int_sms_id = @p0 and tim_sms_executed is not null", oneWay));
                Assert.Contains("\"Token\":\"" + twoWay + "\"", (string)Db.Scalar("select str_sms_status from sms where int_sms_id = @p0 and tim_sms_executed is not null", twoWay));
                // The send refused with 500 and the type 1 row that was never posted both keep a
                // null execution time.
                Assert.Equal(0, Db.Scalar("select count(*) from sms where int_sms_id in (@p0, @p1) and tim_sms_executed is not null", failed, binary));
            }
        }
    }
}

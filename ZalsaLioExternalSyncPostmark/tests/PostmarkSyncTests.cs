/*
 * Integration tests for the Postmark send and status-read jobs, using the SQL Server database
 * named by an environment variable. Postmark is answered by a LocalServer, whose URL is written
 * into a settings row. Each test seeds email_log rows with a fresh Guid in the subjects and
 * addresses, so it can pick out its own rows and requests among those left by other runs. It then
 * runs the job once and reads the rows back.
 */
using System;
using Melroro.Tests;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Postmark.ReadEmailStatus;
using ZalsaLio.ExternalSync.Postmark.SendEmail;

namespace ZalsaLio.ExternalSync.Postmark.Tests
{
    public class PostmarkSyncTests
    {
        /// <summary>
        /// This is null when the variable is unset; every helper connects with it.
        /// </summary>
        private static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");

        // Stands in for Postmark on a free local port (handle: "METHOD /path?query", body -> status, JSON)
        // and points the system_postmark_api_url setting at it.
        private static LocalServer Serve(Func<string, string, (int, string)> handle)
        {
            var server = new LocalServer(c =>
            {
                var (status, json) = handle(c.Request.HttpMethod + " " + c.Request.Url.PathAndQuery, LocalServer.Body(c));
                LocalServer.Reply(c, status, json);
            });
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                // The existing row is updated, or one is added when none exists, so repeated runs
                // keep a single row that points at the latest server.
                var row = db.meta_setting.FirstOrDefault(x => x.str_property == "system_postmark_api_url") ?? db.meta_setting.Add(new meta_setting { str_property = "system_postmark_api_url" });
                row.str_value = server.Url;
                db.SaveChanges();
            }
            return server;
        }

        /// <summary>
        /// The email is saved first to get its id for the receiver and attachment rows, and every
        /// email gets one two-byte attachment. Receivers are (address, type, status): type 0 is
        /// sent as To and type 1 as Cc, as the first test asserts.
        /// </summary>
        private static int AddEmail(string subject, string from, string externalId, params (string to, int type, int status)[] receivers)
        {
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var e = db.email_log.Add(new email_log { str_subject = subject, str_from = from, str_html = "<p>hi</p>", str_external_id = externalId, int_draft_state = false, time_created = DateTime.Now });
                db.SaveChanges();
                foreach (var r in receivers) db.email_log_receiver.Add(new email_log_receiver { int_email_log_id = e.id, str_receiver = r.to, int_receiver_type = r.type, int_status = r.status });
                db.email_log_attachment.Add(new email_log_attachment { int_email_log_id = e.id, bin_data = new byte[] { 1, 2 }, str_filename = "a.bin", str_contenttype = "application/octet-stream" });
                db.SaveChanges();
                return e.id;
            }
        }

        /// <summary>
        /// Receivers come back ordered by id, which is the order AddEmail inserted them, so tests
        /// can index into them.
        /// </summary>
        private static (email_log, List<email_log_receiver>) Read(int id)
        {
            using (var db = Entities.ConnectToSqlServer(Dsn))
                return (db.email_log.Single(x => x.id == id), db.email_log_receiver.Where(x => x.int_email_log_id == id).OrderBy(x => x.id).ToList());
        }

        /// <summary>
        /// The server answers 422 only to the mail whose subject is "fail" plus u. The ok mail must
        /// go out with To and Cc, with From stripped of its "force:" prefix and the attachment
        /// base64-encoded. It must then store the returned MessageID and SubmittedAt and set both
        /// receivers to 2. The failed mail keeps the error text, and its receiver gets 1.
        /// </summary>
        [Fact]
        public void SendRunPostsWaitingMailsAndMarksReceiversSentOrFailed()
        {
            var u = Guid.NewGuid().ToString("N");
            var messageId = Guid.NewGuid();
            var posted = new List<JObject>();
            using (Serve((request, body) =>
            {
                var m = JObject.Parse(body);
                lock (posted) posted.Add(m);
                return (string)m["Subject"] == "fail" + u ? (422, "{\"ErrorCode\":300,\"Message\":\"Invalid 'To' address\"}")
                    : (200, $"{{\"MessageID\":\"{messageId}\",\"SubmittedAt\":\"2026-01-02T03:04:05\",\"ErrorCode\":0}}");
            }))
            {
                var ok = AddEmail("ok" + u, "force:me@x.test", null, ($"a{u}@x.test", 0, 0), ($"c{u}@x.test", 1, 0));
                var fail = AddEmail("fail" + u, null, null, ($"f{u}@x.test", 0, 0));

                new SendEmailSync(Dsn).Run();

                var sent = posted.Single(x => (string)x["Subject"] == "ok" + u);
                Assert.Equal($"a{u}@x.test", (string)sent["To"]);
                Assert.Equal($"c{u}@x.test", (string)sent["Cc"]);
                Assert.Equal("me@x.test", (string)sent["From"]);
                Assert.Equal("AQI=", (string)sent["Attachments"][0]["Content"]);
                var (email, receivers) = Read(ok);
                Assert.Equal(messageId.ToString(), email.str_external_id);
                Assert.Equal(new DateTime(2026, 1, 2, 3, 4, 5), email.time_sent);
                Assert.All(receivers, r => Assert.Equal(2, r.int_status));
                (email, receivers) = Read(fail);
                Assert.Contains("Invalid", email.str_error);
                Assert.Equal(1, receivers.Single().int_status);
            }
        }

        /// <summary>
        /// The second mail gets an extra attachment with null bytes, which AddAttachment cannot
        /// encode. Run must still return normally, and the first mail's receiver must already be
        /// stored as 2.
        /// </summary>
        [Fact]
        public void SendRunKeepsTheSentStatusOfEarlierMailsWhenALaterAttachmentFails()
        {
            var u = Guid.NewGuid().ToString("N");
            using (Serve((request, body) => (200, $"{{\"MessageID\":\"{Guid.NewGuid()}\",\"SubmittedAt\":\"2026-01-02T03:04:05\",\"ErrorCode\":0}}")))
            {
                var ok = AddEmail("ok" + u, null, null, ($"a{u}@x.test", 0, 0));
                var broken = AddEmail("broken" + u, null, null, ($"b{u}@x.test", 0, 0));
                using (var db = Entities.ConnectToSqlServer(Dsn))
                {
                    db.email_log_attachment.Add(new email_log_attachment { int_email_log_id = broken, bin_data = null, str_filename = "empty.bin", str_contenttype = "application/octet-stream" });
                    db.SaveChanges();
                }
                try
                {
                    new SendEmailSync(Dsn).Run();

                    Assert.Equal(2, Read(ok).Item2.Single().int_status);
                }
                finally
                {
                    // The broken mail stays Waiting; take it out of later runs.
                    using (var db = Entities.ConnectToSqlServer(Dsn))
                    {
                        db.email_log_receiver.Where(x => x.int_email_log_id == broken).ToList().ForEach(x => x.int_status = 1);
                        db.SaveChanges();
                    }
                }
            }
        }

        /// <summary>
        /// Both receivers start at 2, and the email's external id is u, so only this email's opens
        /// and bounces queries match; any other request gets "{}", whose lists stay empty. The
        /// opened receiver becomes 3, and the bounced one becomes 1, with the bounce's TypeCode and
        /// Description copied onto it.
        /// </summary>
        [Fact]
        public void StatusReadMarksOpenedReceiversReadAndBouncedOnesFailed()
        {
            var u = Guid.NewGuid().ToString("N");
            using (Serve((request, body) => !request.Contains(u) ? (200, "{}")
                : request.StartsWith("GET /bounces?") ? (200, $"{{\"Bounces\":[{{\"Email\":\"b{u}@x.test\",\"Type\":\"HardBounce\",\"TypeCode\":1,\"Description\":\"gone\"}}]}}")
                : (200, $"{{\"Opens\":[{{\"Recipient\":\"a{u}@x.test\"}}]}}")))
            {
                var id = AddEmail("s" + u, null, u, ($"a{u}@x.test", 0, 2), ($"b{u}@x.test", 0, 2));

                new ReadEmailStatusSync(Dsn).Run();

                var (_, receivers) = Read(id);
                // Index 0 is the "a" receiver and index 1 the "b" receiver, in the order AddEmail
                // inserted them.
                Assert.Equal(3, receivers[0].int_status);
                Assert.Equal(1, receivers[1].int_status);
                Assert.Equal(1, receivers[1].int_error_code);
                Assert.Equal("gone", receivers[1].str_error);
            }
        }
    }
}

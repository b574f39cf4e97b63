/*
 * Tests of SyncHandler.Run for mail configs. Each test stores an ExternalSyncConfig row, runs it,
 * and then reads back email_log, its receivers and attachments, and the config's sync time or
 * error. A GUID subject lets each test find only its own mail, and a LocalServer serves the
 * attachment download.
 */
using System;
using Melroro.Tests;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.EmailSender.Tests
{
    public class EmailSenderTests
    {
        /// <summary>
        /// The connection string comes from the MELRORO_TEST_SQL environment variable, and every
        /// test needs it to be set.
        /// </summary>
        private static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");

        /// <summary>
        /// Stores a config with the subject, sender, two semicolon-separated receivers, an optional
        /// copy receiver, a body whose lines are split by carriage returns, and the attachment
        /// URLs. The saved entity carries the generated id that Reload uses.
        /// </summary>
        private static ExternalSyncConfig AddConfig(int resourceType, string subject, string attachmentUrls, string cc = "c@x.test")
        {
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var c = db.ExternalSyncConfigs.Add(new ExternalSyncConfig { int_resourcetype = resourceType, str_parameter1 = subject, str_parameter2 = "me@x.test",
                    str_parameter3 = "a@x.test; b@x.test", str_parameter4 = cc, str_parameter7 = "Hello\r\rBye", str_parameter8 = attachmentUrls });
                db.SaveChanges();
                return c;
            }
        }

        private static ExternalSyncConfig Reload(int id)
        {
            using (var db = Entities.ConnectToSqlServer(Dsn)) return db.ExternalSyncConfigs.Single(x => x.id == id);
        }

        [Fact]
        public void RunQueuesTheConfiguredMailWithItsDownloadedAttachment()
        {
            // Every request gets three bytes, a PDF content type and the file name r.pdf, and the
            // stored attachment must keep all three.
            using (var http = new LocalServer(c => { c.Response.ContentType = "application/pdf"; c.Response.AddHeader("Content-Disposition", "attachment; filename=\"r.pdf\""); LocalServer.Reply(c, 200, new byte[] { 7, 8, 9 }); }))
            {
                var subject = Guid.NewGuid().ToString("N");
                var config = AddConfig(246, subject, http.Url + "files/1");

                SyncHandler.Run(Dsn, config);

                using (var db = Entities.ConnectToSqlServer(Dsn))
                {
                    var log = db.email_log.Single(x => x.str_subject == subject);
                    Assert.False(log.int_draft_state);
                    Assert.Equal("me@x.test", log.str_from);
                    // "Hello\r\rBye" becomes one paragraph per text line. The empty line between
                    // them yields no empty paragraph.
                    Assert.Contains("<p>Hello</p><p>Bye</p>", log.str_html);
                    var attachment = db.email_log_attachment.Single(x => x.int_email_log_id == log.id);
                    Assert.Equal(("r.pdf", "application/pdf"), (attachment.str_filename, attachment.str_contenttype));
                    Assert.Equal(new byte[] { 7, 8, 9 }, attachment.bin_data);
                    var receivers = db.email_log_receiver.Where(x => x.int_email_log_id == log.id).OrderBy(x => x.id).ToList()
                        .Select(x => $"{x.str_receiver}:{x.int_receiver_type}:{x.int_status}");
                    // Each receiver reads as address:type:status. Both To addresses get type 0,
                    // the copy gets type 1, and all have status 0.
                    Assert.Equal(new[] { "a@x.test:0:0", "b@x.test:0:0", "c@x.test:1:0" }, receivers);
                }
                Assert.NotNull(Reload(config.id).time_sync);
            }
        }

        [Fact]
        public void RunQueuesAMailWithoutAttachmentsOrCopies()
        {
            var subject = Guid.NewGuid().ToString("N");
            var config = AddConfig(246, subject, null, cc: null);

            SyncHandler.Run(Dsn, config);

            Assert.Null(Reload(config.id).str_syncerror);
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var log = db.email_log.Single(x => x.str_subject == subject);
                Assert.False(log.int_draft_state);
                Assert.False(db.email_log_attachment.Any(x => x.int_email_log_id == log.id));
                var receivers = db.email_log_receiver.Where(x => x.int_email_log_id == log.id).OrderBy(x => x.id).ToList()
                    .Select(x => $"{x.str_receiver}:{x.int_receiver_type}:{x.int_status}");
                Assert.Equal(new[] { "a@x.test:0:0", "b@x.test:0:0" }, receivers);
            }
        }

        [Fact]
        public void FailedDownloadIsWrittenToTheConfigAndOtherResourceTypesAreLeftAlone()
        {
            var subject = Guid.NewGuid().ToString("N");
            // The attachment URL points at port 1 on the loopback address, where the test expects
            // the download to fail.
            var failing = AddConfig(246, subject, "http://127.0.0.1:1/missing.pdf");
            var other = AddConfig(247, subject, "http://127.0.0.1:1/missing.pdf");

            SyncHandler.Run(Dsn, failing);
            // Resource type 247 gets the same failing URL, yet the test expects no sync error on
            // it.
            SyncHandler.Run(Dsn, other);

            Assert.NotEmpty(Reload(failing.id).str_syncerror);
            Assert.Null(Reload(other.id).str_syncerror);
            // A failed download queues no mail at all, not even one without the attachment.
            using (var db = Entities.ConnectToSqlServer(Dsn)) Assert.False(db.email_log.Any(x => x.str_subject == subject));
        }
    }
}

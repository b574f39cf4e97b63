/*
 * Runs one work-order mail import from end to end, as the sync loop would run it. A LocalServer
 * plays the central mail API, which lists two mail ids and serves each raw mail, and also the
 * product API, which handles token, file lookup and upload. It records every request it gets. The
 * mail whose body matches the pattern must become a work order with its PDF uploaded and then be
 * marked processed. The other mail must be marked rejected, create no work order, and leave logged
 * rejection mails for its sender and for the developer.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.MailParser.Tests
{
    /// <summary>The import as the program's sync loop runs it (the container's strategy picks the factory for a type 252
    /// config) against a LocalServer standing in for the central mail API the system options name (ApiCentral) and for the
    /// product API that gets the attachments.</summary>
    public class MailWorkorderImportTests
    {
        static object Sql(string text, object value)
        {
            using (var c = new SqlConnection(ProgramServices.Dsn))
            {
                c.Open();
                var cmd = new SqlCommand(text, c);
                cmd.Parameters.AddWithValue("@p0", value);
                return cmd.ExecuteScalar();
            }
        }

        [Fact]
        public void AParsedMailBecomesAWorkorderWithItsAttachment_AndAnotherIsRejectedToItsSenderAndTheDeveloper()
        {
            // Random ids keep runs apart in a shared database. The rejected mail's id is one
            // lower; for example, 500000 and 499999 are listed in that order.
            int good = new Random().Next(100000, int.MaxValue), bad = good - 1;
            string address = $"order{good}@melroro.test";
            // The first mail is multipart: a plain text part matching Parameter2 and a base64 PDF
            // attachment. The second mail is plain text that the pattern cannot match.
            var mails = new Dictionary<string, string>
            {
                [good.ToString()] = "From: Anna <anna@kund.test>\r\nSubject: Order\r\nMIME-Version: 1.0\r\nContent-Type: multipart/mixed; boundary=\"b\"\r\n\r\n"
                    + "--b\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nBeskrivning: Byt takpannor\r\nOrt: Uppsala\r\n"
                    + "--b\r\nContent-Type: application/pdf\r\nContent-Disposition: attachment; filename=\"a.pdf\"\r\nContent-Transfer-Encoding: base64\r\n\r\nJVBERi0=\r\n--b--\r\n",
                [bad.ToString()] = "From: Bo <bo@kund.test>\r\nSubject: Fraga\r\nContent-Type: text/plain\r\n\r\nKan ni ringa mig?\r\n"
            };
            var calls = new List<string>();
            var services = ProgramServices.Services.Value;
            using (var api = new LocalServer(c =>
            {
                var q = c.Request.QueryString;
                var body = LocalServer.Body(c);
                // Each request is logged as method, path, action and id. " a.pdf" is added when
                // the body holds both the file name and "%PDF", so the list shows that the decoded
                // attachment was uploaded.
                lock (calls) calls.Add($"{c.Request.HttpMethod} {c.Request.Url.AbsolutePath} {q["action"]} {q["id"]}{(body.Contains("a.pdf") && body.Contains("%PDF") ? " a.pdf" : "")}");
                // Every file lookup gets 404, and the expected calls then show the upload POST to
                // the same folder.
                if (c.Request.Url.AbsolutePath.Contains("/files/filer/")) LocalServer.Reply(c, 404, "");
                else LocalServer.Reply(c, 200, q["action"] == "getmails" && q["emails"] == address ? $"{good},{bad}" : q["action"] == "getmailblob" ? mails[q["id"]]
                    : c.Request.Url.AbsolutePath.EndsWith("token") ? "{\"access_token\":\"t\",\"token_type\":\"Bearer\",\"expires_in\":3600}" : "");
            }))
            {
                ((SystemOptions)services.GetRequiredService<ISystemOptions>()).ApiCentral = api.Url;
                // Parameter1 is the mailbox and Parameter2 the regex with Description and City
                // groups. Parameter4 is the developer's address, and Parameters 8 to 10 are the
                // product API's URL, user and password. Parameter3 and Parameters 5 to 7 stay
                // null.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 252, Company = 1, Parameter1 = address,
                    Parameter2 = @"Beskrivning:\s*(?<Description>[^\r\n]+)\s*Ort:\s*(?<City>[^\r\n]+)", Parameter4 = "dev@melroro.test",
                    Parameter8 = api.Url, Parameter9 = "mailimport", Parameter10 = "x" };
                Assert.True(services.GetRequiredService<IExternalSyncStrategy>().Create(config).Run().Changes);
            }

            var workorder = Convert.ToInt32(Sql("select id from workorder where str_external_reference = @p0", good.ToString()));
            // The named groups are trimmed into Description and City, so the two columns join to
            // the captured values with one space between them.
            Assert.Equal("Byt takpannor Uppsala", Sql("select str_description + ' ' + str_city from workorder where id = @p0", workorder));
            // Order matters here. The good mail is fetched, a token is requested, and the file is
            // looked up and uploaded before the mail is marked processed. The bad mail is then
            // fetched and marked rejected.
            Assert.Equal(new[] { $"GET /api.asp getmails ", $"GET /api.asp getmailblob {good}", "POST /Authentication/token  ", $"GET /workorder/{workorder}/files/filer/a.pdf  ",
                $"POST /workorder/{workorder}/files/filer   a.pdf", $"GET /api.asp setprocessed {good}", $"GET /api.asp getmailblob {bad}", $"GET /api.asp setrejected {bad}" }, calls);
            Assert.Null(Sql("select id from workorder where str_external_reference = @p0", bad.ToString()));
            // Takes the newest logged mail for a receiver, so rows from earlier runs for the same
            // fixed developer address do not count.
            string Rejection(string receiver) => (string)Sql("select top 1 l.str_html from email_log l join email_log_receiver r on r.int_email_log_id = l.id where r.str_receiver = @p0 order by l.id desc", receiver);
            Assert.Contains("Kan ni ringa mig?", Rejection("bo@kund.test"));
            // The sender's mail quotes the unparsed body, while the developer's mail names the
            // rejected mail's id.
            Assert.Contains($"Mail Id: {bad}", Rejection("dev@melroro.test"));
        }
    }
}

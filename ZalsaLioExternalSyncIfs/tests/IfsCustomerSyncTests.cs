/*
 * Runs the IFS customer import against a LocalServer that serves both the token realm and the main
 * API. Run builds a type 500 config with Status 2 for a resync and 1 otherwise. Parameter1 is the
 * realm URL, Parameters 2 and 3 are client id and secret, Parameter4 is the main API base and
 * Parameter5 names the quick report, whose path becomes QuickReport_Rep(). The tests check the
 * logged requests, the imported_customer rows and the result's Changes and ReportError.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Ifs.Tests
{
    /// <summary>Runs the import as the program does (the container's strategy picks the factory) against a LocalServer
    /// standing in for the IFS realm and main API.</summary>
    public class IfsCustomerSyncTests
    {

        /// <summary>
        /// The realm defaults to a valid path; the last test passes "auth" to reach the rejection
        /// case.
        /// </summary>
        static IExternalSyncResult Run(LocalServer api, int company, bool resync, string realm = "auth/realms/r") =>
            ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(new Core.Types.__ExternalSync.ExternalSyncConfig
            {
                ResourceType = 500, Company = company, Status = resync ? 2 : 1, Sync = new DateTime(2024, 6, 9, 18, 16, 16, DateTimeKind.Utc),
                Parameter1 = api.Url + realm, Parameter2 = "id", Parameter3 = "secret", Parameter4 = api.Url + "main", Parameter5 = "Rep"
            }).Run();

        [Fact]
        public void DeltaImportReadsTheQuickReportPagesThenTheChangedCustomersWithOneToken()
        {
            int company = new Random().Next(100000, int.MaxValue);
            var log = new List<string>();
            IExternalSyncResult result;
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                // The body is read before any reply, so the token route can check the form fields.
                var body = LocalServer.Body(c);
                lock (log) log.Add($"{r.HttpMethod} {Uri.UnescapeDataString(r.Url.PathAndQuery)} {r.Headers["Authorization"]}");
                string path = r.Url.AbsolutePath, query = Uri.UnescapeDataString(r.Url.Query);
                // Routes answer only exact requests, and anything else gets 404. The first report
                // page must filter on last-modified at or after Sync in UTC; it returns " 1001 ",
                // an empty id and a next link with skiptoken=2. That page returns "O'N" and
                // "1001". The customer query must then name 1001 and O'N once each, with the quote
                // doubled as 'O''N'. This shows that ids are trimmed, empty ones dropped and
                // duplicates merged.
                if (path == "/auth/realms/r/protocol/openid-connect/token" && body.Contains("grant_type=client_credentials") && body.Contains("client_secret=secret"))
                    LocalServer.Reply(c, 200, "{\"access_token\":\"t\",\"expires_in\":300}");
                else if (path == "/main/QuickReports.svc/QuickReport_Rep()" && query.Contains("skiptoken"))
                    LocalServer.Reply(c, 200, "{\"value\":[{\"C1_CUSTOMER_ID\":\"O'N\"},{\"C1_CUSTOMER_ID\":\"1001\"}]}");
                else if (path == "/main/QuickReports.svc/QuickReport_Rep()" && query.Contains("$filter=C2_LAST_MODIFIED_TIME_ ge 2024-06-09T18:16:16Z"))
                    LocalServer.Reply(c, 200, "{\"value\":[{\"C1_CUSTOMER_ID\":\" 1001 \"},{\"C1_CUSTOMER_ID\":\"\"}],\"@odata.nextLink\":\"" + r.Url.GetLeftPart(UriPartial.Path) + "?$skiptoken=2\"}");
                else if (path == "/main/CustomerHandling.svc/CustomerInfoSet" && query.Contains("$filter=CustomerId eq '1001' or CustomerId eq 'O''N'"))
                    LocalServer.Reply(c, 200, "{\"value\":[{\"CustomerId\":\"1001\",\"Name\":\"A\",\"AssociationNo\":\"556677-8899\",\"CustomerCategory\":\"CUSTOMER\"},{\"CustomerId\":\"O'N\",\"Name\":\"B\"},{\"CustomerId\":\" \"}]}");
                else
                    LocalServer.Reply(c, 404, "");
            }))
                result = Run(api, company, false);

            Assert.True(result.Changes, result.ReportError);
            // One token request serves all three API calls: the two report pages and the customer
            // query.
            Assert.Single(log, x => x.Contains("openid-connect"));
            Assert.Equal(3, log.Count(x => x.EndsWith(" Bearer t")));
            // O'N has no association number or category, so its row ends in two spaces. The
            // customer whose id is " " is not stored.
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
                Assert.Equal(new[] { "1001 556677-8899 CUSTOMER", "O'N  " },
                    db.imported_customer.Where(x => x.int_company == company).OrderBy(x => x.str_no).ToList().Select(x => $"{x.str_no} {x.str_corporateno} {x.str_customer_category}"));
        }

        [Fact]
        public void AnEmptyReadSkipsTheImporterAndAnEmptyResyncIsAnError()
        {
            // Token requests get a token; every other request gets an empty value list.
            using (var api = new LocalServer(c => LocalServer.Reply(c, 200, c.Request.Url.AbsolutePath.EndsWith("token") ? "{\"access_token\":\"t\",\"expires_in\":300}" : "{\"value\":[]}")))
            {
                // A delta read with no customers reports neither changes nor an error.
                var delta = Run(api, 1, false);
                Assert.Equal((false, null), (delta.Changes, delta.ReportError));
                // The same empty read as a resync (Status 2) is reported as an error.
                Assert.Contains("IFS returned no customers", Run(api, 1, true).ReportError);
                // A realm of "auth" makes the call throw instead of reporting an error.
                Assert.Throws<ArgumentException>(() => Run(api, 1, false, "auth"));
            }
        }
    }
}

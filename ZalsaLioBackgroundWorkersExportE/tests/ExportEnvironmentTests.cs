/*
 * Seeds a company and four salesmen under a random group, points the settings at portal company 7
 * and endpoint 3, and runs one pass. It then checks both the recorded HTTP calls and the rows
 * written back. The local server's reply rules model portal state: no user exists yet,
 * subdivisions are remembered per company number, and created user ids derive from the log length.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;
using Xunit;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.Service;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.Tests
{
    /// <summary>The export as the program's worker runs it (resolved from the container) against a LocalServer standing in
    /// for the portal admin and its sign-in (MELRORO_HOSTS, as the start command sets it). The test's users are in a group
    /// of their own, and login_portaladmin_exclude_groups leaves out every other group of the shared database.</summary>
    public class ExportEnvironmentTests
    {
        static object Sql(string text, params object[] values)
        {
            using (var c = new SqlConnection(ProgramServices.Dsn))
            {
                c.Open();
                var cmd = new SqlCommand(text, c);
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                return cmd.ExecuteScalar();
            }
        }

        [Fact]
        public async Task ExportGivesCompaniesSubdivisionsAndUsersPortalLogins_AndTakesUsersWhoNoLongerQualifyOutOfThePortalCompany()
        {
            var services = ProgramServices.Services.Value;
            // Proves the worker is registered before the service is driven directly.
            Assert.Contains(services.GetRequiredService<IEnumerable<IBackgroundWorker>>(), x => x is ExportEnvironmentWorker);
            // A group that no existing salesman is likely to have; it also keeps the test's names
            // and e-mails unique.
            int group = new Random().Next(100000, int.MaxValue);
            string anna = $"anna{group}@bygg.test", bo = $"bo{group}@bygg.test";
            var company = Convert.ToInt32(Sql("insert into company (str_name) values (@p0); select scope_identity()", "Bygg " + group));
            foreach (var (name, value) in new[] { ("login_portaladmin_active", "1"), ("system_portaladmin_companyid", "7"), ("system_portaladmin_endpointid", "3"),
                ("login_portaladmin_exclude_groups", Sql("select string_agg(cast(int_group as nvarchar), ',') from (select distinct int_group from salesman where int_group is not null) g") as string ?? "") })
            {
                Sql("delete from meta_setting where str_property = @p0", name);
                Sql("insert into meta_setting (str_property, str_value, time_modified) values (@p0, @p1, getdate())", name, value);
            }
            // Anna and Bo qualify. The user with an empty e-mail must never be sent. The one with
            // status 2 and a portal id is the one to remove. The shared str_oauth_identity '77' is
            // the userDbId that the removal call is expected to carry.
            foreach (var (name, email, status, portalId) in new[] { ("Anna", anna, 0, null), ("Bo", bo, 0, null), ("Utan epost", "", 0, null), ("Slutat", $"slutat{group}@bygg.test", 2, "slutat") })
                Sql("insert into salesman (str_name, str_email, str_mobile, str_username, int_company, int_group, int_status, str_portaladmin_userid, str_oauth_identity) values (@p0, @p1, '070', @p0, @p2, @p3, @p4, @p5, '77')",
                    name + group, email, company, group, status, (object)portalId ?? DBNull.Value);

            var log = new List<string>();
            var subdivisions = new Dictionary<string, int>();
            using (var api = new LocalServer(c =>
            {
                string path = c.Request.Url.AbsolutePath, body = LocalServer.Body(c);
                lock (log) log.Add($"{c.Request.HttpMethod} {path} {c.Request.Headers["Authorization"]} {body}");
                // The company number from the query filter is the key into the subdivision map.
                var number = c.Request.QueryString["Filter"]?.Replace("externalCompanyNumber=", "");
                lock (subdivisions)
                    LocalServer.Reply(c, 200, path.EndsWith("authenticateuser") ? "{\"token\":\"t1\"}" : path.EndsWith("/exists") ? "false"
                        : path.EndsWith("/querysubdivisions") ? "{\"data\":[" + (subdivisions.TryGetValue(number, out var id) ? "{\"subdivisionId\":" + id + "}" : "") + "]}"
                        : path.EndsWith("/subdivision") ? (subdivisions[(string)JObject.Parse(body)["data"]["externalCompanyNumber"]] = 900 + subdivisions.Count).ToString()
                        : path == "/api/Users" ? (500 + log.Count).ToString() : "");
            }))
            {
                // Routes both portal host names to the local server.
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", $"admin.portal.example={api.Url},auth.portal.example={api.Url}");
                await services.GetRequiredService<IExportEnvironment>().Start();
            }

            // Throws if the export never created a subdivision for the test company.
            var subdivision = subdivisions[company.ToString()];
            Assert.Equal(subdivision, Convert.ToInt32(Sql("select int_portaladmin_subdivision from company where id = @p0", company)));
            Assert.StartsWith("POST /api/Authentication/authenticateuser", log[0]);
            // Every call after the sign-in carries the token that the sign-in returned.
            Assert.All(log.Skip(1), x => Assert.Contains(" Bearer t1 ", x));
            foreach (var email in new[] { anna, bo })
            {
                var created = log.Single(x => x.StartsWith("POST /api/Users ") && x.Contains($"\"userId\":\"{email}\""));
                Assert.Contains("{\"data\":{\"companyId\":7,", created);
                Assert.Contains(log, x => x.StartsWith("POST /api/Users/addorupdatesubdivision") && x.Contains($"\"userId\":\"{email}\"") && x.Contains($"\"endpointId\":3,\"subdivisionDefinition\":{{\"subdivisionId\":{subdivision},\"externalCompanyNumber\":{company}"));
                // The saved portal user id is the e-mail, and the oauth identity is the created
                // user's id.
                Assert.Equal((email, (500 + log.IndexOf(created) + 1).ToString()), ((string)Sql("select str_portaladmin_userid from salesman where str_email = @p0", email), (string)Sql("select str_oauth_identity from salesman where str_email = @p0", email)));
            }
            // The user without an e-mail appears in no request.
            Assert.DoesNotContain(log, x => x.Contains("Utan epost"));
            Assert.Contains(log, x => x.StartsWith("POST /api/Users/removecompany Bearer t1 {\"userDbId\":77,\"companyId\":7}"));
            // The leaving user's portal id is cleared locally.
            Assert.Equal(DBNull.Value, Sql("select str_portaladmin_userid from salesman where str_name = @p0", "Slutat" + group));
        }
    }
}

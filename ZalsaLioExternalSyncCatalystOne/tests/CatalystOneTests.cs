/*
 * Runs the HR import for resource type 304 end to end against a LocalServer that logs every
 * request. Two unique access groups are seeded first, then three employees are served, and the
 * test checks that only one becomes a salesman, with both access links. It also checks that one
 * bulk import is posted back carrying the new salesman id. The token endpoint answers only when
 * client_secret is "s" plus client_id, and it returns the client id itself as the access token. So
 * the config's pairs imp/simp and exp/sexp give the tokens imp and exp. Only the export request
 * made with token imp gets user data, and every other request gets "{}".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.CatalystOne.Tests
{
    /// <summary>Runs the import as the program does (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for the HR API; its token is the client id the request sends.</summary>
    public class CatalystOneTests
    {
        /// <summary>
        /// Each call opens a new context on the test DSN, so seeding and checking never share
        /// tracked entities.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        static string Employee(string name, string no, string dept, string group) => "{\"@LAST_MODIFIED\":\"2026-01-01T00:00:00\",\"STANDARD_FIELDS\":{\"NAME\":{\"value\":\"" + name + "\"},\"EMAIL\":{\"value\":\"" + name + "@x\"}},"
            + "\"CUSTOM_FIELDS\":{\"FIELD\":[{\"NAME\":\"EmpNo\",\"VALUE\":{\"value\":\"" + no + "\"}},{\"NAME\":\"Dept\",\"VALUE\":{\"value\":\"" + dept + "\"}},{\"NAME\":\"Groups\",\"VALUES\":{\"VALUE\":[{\"value\":\"" + group + "\"}]}}]}}";

        [Fact]
        public void ImportKeepsNumberedEmployeesThatPassTheFiltersAndWritesTheSalesmanIdBack()
        {
            // A random high company number means the Single query on salesman matches only this
            // run's row.
            int company = new Random().Next(100000, int.MaxValue);
            // The 8-character key makes names unique per run: group is the group the employees
            // carry, and fallback is the group named by Parameter11.
            string key = Guid.NewGuid().ToString("N").Substring(0, 8), group = "G" + key, fallback = "D" + key;
            accessgroup g = new accessgroup { str_name = group }, d = new accessgroup { str_name = fallback };
            // The groups are saved before the run, so g.id and d.id are set for the access link
            // assertion.
            using (var db = Db()) { db.accessgroup.Add(g); db.accessgroup.Add(d); db.SaveChanges(); }
            var log = new List<string>();
            IExternalSyncResult result;
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                var body = LocalServer.Body(c);
                // The lock keeps adds to the shared list from overlapping if the handler runs on
                // more than one thread.
                lock (log) log.Add($"{r.HttpMethod} {r.Url.PathAndQuery} {body}");
                // A passes (EmpNo 1, Dept "sales", which the filter "Sales" still accepts in this
                // test). B is dropped for its empty EmpNo, and C is dropped because HR is not in
                // the department filter.
                LocalServer.Reply(c, 200, r.Url.AbsolutePath == "/api/v2/oauth2/token" && r.Headers["client_secret"] == "s" + r.Headers["client_id"] ? "{\"response\":{\"responseMessage\":{\"access_token\":\"" + r.Headers["client_id"] + "\"}}}"
                    : r.Url.PathAndQuery == "/api/v2/export?access_token=imp" ? "{\"USERS\":{\"USER\":[" + Employee("A" + key, "1", "sales", group) + "," + Employee("B" + key, "", "Sales", group) + "," + Employee("C" + key, "3", "HR", group) + "]}}"
                    : "{}");
            }))
            {
                // Parameter1 is the base URL with no trailing slash, 2/3 and 5/6 are the import
                // and export credentials, 4 and 10 name the group and number fields, and 7 is the
                // department filter. Parameter9 gives the write-back field as id:name, and
                // Parameter11 names the group every imported salesman also gets.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 304, Company = company, Parameter1 = api.Url.TrimEnd('/'), Parameter2 = "imp", Parameter3 = "simp",
                    Parameter4 = "Groups", Parameter5 = "exp", Parameter6 = "sexp", Parameter7 = "Dept=Sales,IT", Parameter9 = "42:MelroroId", Parameter10 = "EmpNo", Parameter11 = fallback };
                // The run happens inside the using block so the server is still listening.
                result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }

            Assert.True(result.Changes);
            using (var db = Db())
            {
                // Single requires exactly one salesman for the company, which proves B and C were
                // not created.
                var salesman = db.salesman.Single(x => x.int_company == company);
                Assert.Equal(("A" + key, "A" + key + "@x"), (salesman.str_name, salesman.str_email));
                // Live links must be exactly the fallback group and the employee group; the
                // OrderBy puts d first so the comparison does not depend on insert order.
                Assert.Equal(new[] { d.id, g.id }, db.access_link.Where(x => x.int_salesman == salesman.id && x.int_deleted == 0).Select(x => x.int_resource.Value).OrderBy(x => x == d.id ? 0 : 1).ToArray());
                // Exactly one bulk import must be posted, and it must use the export token exp.
                var bulk = log.Single(x => x.StartsWith("POST /api/v2/bulkImport?access_token=exp "));
                Assert.Contains("A" + key + "@x", bulk);
                // The write-back field carries 42 as a number, the field name, and the new
                // salesman id as a string value.
                Assert.Contains("{\"@FIELD_ID\":42,\"NAME\":\"MelroroId\",\"VALUE\":{\"value\":\"" + salesman.id + "\"}", bulk);
                // The employee removed by the filter must not appear in the export.
                Assert.DoesNotContain("C" + key, bulk);
            }
        }
    }
}

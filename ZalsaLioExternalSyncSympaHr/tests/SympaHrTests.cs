/*
 * Runs the HR employee import through the program's container against a LocalServer that returns
 * five employees. It then checks the one salesman row stored for a random company and the sync key
 * the run returns.
 */
using System;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.SympaHr.Tests
{
    /// <summary>Runs the import as the program does (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for the HR API (Basic u:p).</summary>
    public class SympaHrTests
    {

        static string Employee(string id, long? no) => "{\"sympaID\":\"" + id + "\",\"employeeNumber\":" + (no?.ToString() ?? "null") + ",\"firstName\":\"F" + no + "\",\"lastName\":\"L\",\"emailaddress\":\"e" + no + "@x\"}";

        [Fact]
        public void ImportTakesEmployeesAfterTheSyncKeyExceptExcludedNumbersAndKeepsTheHighestId()
        {
            int company = new Random().Next(100000, int.MaxValue);
            // The long literal keeps company times 10 from overflowing int.
            long no = company * 10L;
            IExternalSyncResult result;
            // A request without the expected Authorization header gets 401. The body is the same
            // five employees either way.
            using (var api = new LocalServer(c => LocalServer.Reply(c, c.Request.Headers["Authorization"] == "Basic dTpw" ? 200 : 401, "{\"value\":["
                + Employee("10", no) + "," + Employee("11", no + 1) + "," + Employee("5", no + 2) + "," + Employee("x", no + 3) + "," + Employee("12", null) + "]}")))
            {
                // Only id 10 is expected to be stored and become the key. Id 11 carries a number
                // listed in Parameter7, 5 is not above SyncKey 5, x is not numeric and 12 has no
                // employee number.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 251, Company = company, SyncKey = "5", Parameter1 = api.Url, Parameter2 = "u", Parameter3 = "p", Parameter7 = "7," + (no + 1) };
                result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }

            Assert.True(result.Changes);
            Assert.Equal("10", result.SyncKey);
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var salesman = db.salesman.Single(x => x.int_company == company);
                Assert.Equal((no.ToString(), "F" + no + " L", "e" + no + "@x"), (salesman.str_employeenumber, salesman.str_name, salesman.str_email));
            }
        }
    }
}

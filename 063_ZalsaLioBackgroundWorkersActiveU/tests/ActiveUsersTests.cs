using System;
using System.Threading.Tasks;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.ActiveUser;

namespace ZalsaLio.BackgroundWorkers.ActiveUsers.Tests
{
    // The worker's step posts to a metrics host named in the code with no setting, so the count it
    // posts is taken below the HTTP call. Only this test uses negative company ids.
    public class ActiveUsersTests
    {
        [Fact]
        public async Task SalesmenActiveInTheLastFiveMinutesAreCountedOncePerCompany()
        {
            Db.Scalar("update login set time_lastactivity = null where int_salesman in (select id from salesman where int_company < 0)");
            var company = -Db.Random.Next(1, int.MaxValue);
            int Salesman(string name) => Db.Insert("salesman", "str_name, str_username, int_company", "active " + name, name, company);
            void Login(int salesman, int secondsAgo) => Db.Insert("login", "int_salesman, time_lastactivity", salesman, DateTime.Now.AddSeconds(-secondsAgo));
            var active = Salesman("a");
            Login(active, 10);
            Login(active, 20);
            Login(Salesman("b"), 600);
            Login(Salesman("system"), 10);

            var result = await new ActiveUserRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn }).GetActiveUsers();

            Assert.Equal((company, 1), (result.CompanyId, result.ActiveUsers));
        }
    }
}

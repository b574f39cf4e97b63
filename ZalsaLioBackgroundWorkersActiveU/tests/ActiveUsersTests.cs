/*
 * Checks that the active-user service reads recent salesman logins from the test database and
 * posts one count per company to a metrics endpoint served by a LocalServer.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json.Linq;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.ActiveUser;
using ZalsaLio.Services.ActiveUser;

namespace ZalsaLio.BackgroundWorkers.ActiveUsers.Tests
{
    // The worker's step posts to the metrics host named in the code, which MELRORO_HOSTS points at a LocalServer here
    // (set before the service's type is first used). Only this test uses negative company ids.
    public class ActiveUsersTests
    {
        [Fact]
        public async Task SalesmenActiveInTheLastFiveMinutesArePostedOncePerCompanyToTheMetricsHost()
        {
            // Clearing activity for every negative-company salesman removes rows left by earlier
            // runs, so only this run's logins count.
            Db.Scalar("update login set time_lastactivity = null where int_salesman in (select id from salesman where int_company < 0)");
            // A random negative id keeps this run's company apart from the others.
            var company = -Db.Random.Next(1, int.MaxValue);
            int Salesman(string name) => Db.Insert("salesman", "str_name, str_username, int_company", "active " + name, name, company);
            void Login(int salesman, int secondsAgo) => Db.Insert("login", "int_salesman, time_lastactivity", salesman, DateTime.Now.AddSeconds(-secondsAgo));
            var active = Salesman("a");
            Login(active, 10);
            // Two recent logins for one salesman must count as a single active user.
            Login(active, 20);
            // 600 seconds ago falls outside the five-minute window.
            Login(Salesman("b"), 600);
            // A recent login by the username "system" is expected to be left out of the count.
            Login(Salesman("system"), 10);
            var posts = new List<string>();
            // Requests arrive on the server's thread, so the list is locked.
            using (var metrics = new LocalServer(c => { lock (posts) posts.Add(c.Request.HttpMethod + " " + c.Request.Url.AbsolutePath + " " + LocalServer.Body(c)); }))
            {
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", "metrics.example=" + metrics.Url);
                // SystemId is given as the string "7" and appears as the integer 7 in the body.
                var options = new SystemOptions { DatabaseConnectionString = Db.Dsn, SystemId = "7" };
                await new ActiveUserService(options, new ActiveUserRepository(options), NullLogger<ActiveUserService>.Instance).SendStatistics();
            }

            // Exactly one post is expected for the single company with activity.
            var post = Assert.Single(posts);
            Assert.StartsWith("POST /api/metrics/users-logged-in ", post);
            // The JSON body starts at the first brace, after the method and path.
            var body = JObject.Parse(post.Substring(post.IndexOf('{')));
            // Only salesman a counts, so ActiveUsers is 1.
            Assert.Equal((7, company, 1), ((int)body["SystemId"], (int)body["CompanyId"], (int)body["ActiveUsers"]));
        }
    }
}

/*
 * Checks that GetModifiedUsers returns a recently modified salesman who has no company, reading
 * the portal ids and a company of 0.
 */
using System;
using System.Linq;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.Salesman;

namespace ZalsaLio.Infrastructure.Tests
{
    public class SalesmanRepositoryTests
    {
        [Fact]
        public void ModifiedPortalUsersListAUserWithoutCompany()
        {
            var u = Db.Random.Next().ToString();
            // No company column is set, and str_oauth_identity holds the text "12", which is
            // expected back as PortalAdminUserDbId 12.
            var withoutCompany = Db.Insert("salesman", "str_name, str_portaladmin_userid, str_oauth_identity, int_group, int_status, time_modified", "p" + u, "user" + u, "12", 1, 0, DateTime.Now);

            // The five-minute window takes in the row just inserted.
            var users = new SalesmanRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn }, null, null).GetModifiedUsers(DateTime.Now.AddMinutes(-5)).ToList();

            var user = users.Single(x => x.Id == withoutCompany);
            Assert.Equal<(string, int?, int)>(("user" + u, 12, 0), (user.PortalAdminUserId, user.PortalAdminUserDbId, user.CompanyId));
        }
    }
}

/*
 * Runs the customer import end to end through the program's container against a loopback server,
 * checking paging, Basic credentials, stored rows and how a 401 is reported, then checks how
 * Parameter4 chooses among authentication methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.PrilaTra.Api.Authentication;
using ZalsaLio.ExternalSync.PrilaTra.Imports;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.PrilaTra.Tests
{
    /// <summary>Runs the import as the program does (the container's strategy picks the factory) against a LocalServer
    /// standing in for the customer API: pages of {Count, Items, ContinuationToken} behind Basic credentials.</summary>
    public class PrilaTraTests
    {
        [Fact]
        public void CustomerImportReadsEveryPageAndImportsTheNumberedCustomers()
        {
            // A random company number keeps this run's rows apart from earlier runs, since the
            // database check below filters on it.
            int company = new Random().Next(100000, int.MaxValue);
            var urls = new List<string>();
            // Status 1 keeps Resync false; Parameter1 is filled in once the server's URL is known.
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 439, Company = company, Status = 1, Parameter2 = "user", Parameter3 = "pw", Parameter4 = "BasicAuthentication" };
            IExternalSyncResult result;
            using (var api = new LocalServer(c =>
            {
                // The handler may run on server threads, so the shared list is locked.
                lock (urls) urls.Add(c.Request.Url.PathAndQuery);
                // Anything but Basic user:pw gets 401; the first page carries token p2 and the p2
                // page carries none, so two pages make up a run.
                if (c.Request.Headers["Authorization"] != "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes("user:pw")))
                    LocalServer.Reply(c, 401, "");
                else if (c.Request.QueryString["continuationToken"] == "p2")
                    LocalServer.Reply(c, 200, "{\"Count\":1,\"Items\":[{\"CustomerNumber\":\"K2\",\"OrganizationName\":\"B\"}]}");
                else
                    LocalServer.Reply(c, 200, "{\"Count\":2,\"Items\":[{\"CustomerNumber\":\"K1\",\"OrganizationName\":\"A\",\"OrganizationNumber\":\"556677-8899\"},{\"OrganizationName\":\"No number\"}],\"ContinuationToken\":\"p2\"}");
            }))
            {
                config.Parameter1 = api.Url + "customers";
                result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
                // A wrong password makes the second run get 401, which must come back in
                // ReportError rather than as an exception.
                config.Parameter3 = "wrong";
                Assert.Contains("401", ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run().ReportError);
            }

            Assert.Equal((true, null), (result.Changes, result.ReportError));
            // Take(2) skips the failing run's requests, which are logged afterwards.
            Assert.Equal(new[] { "/customers/", "/customers/?continuationToken=p2" }, urls.Take(2));
            // The item without a CustomerNumber is not stored, and K2 lacks an organization
            // number, so its line ends in a space.
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
                Assert.Equal(new[] { "K1 A 556677-8899", "K2 B " },
                    db.imported_customer.Where(x => x.int_company == company).OrderBy(x => x.str_no).ToList().Select(x => $"{x.str_no} {x.str_assigner} {x.str_corporateno}"));
        }

        [Fact]
        public void Parameter4ChoosesBasicOrEntraAuthenticationAndRefusesAnyOther()
        {
            // A lower-case basicauthentication still selects Basic, so the name matches regardless
            // of case.
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { Parameter1 = "https://api.businesscentral.dynamics.com/v2.0/t1/Production/api/customers", Parameter2 = "user", Parameter3 = "pw", Parameter4 = "basicauthentication" };
            var client = new HttpClient();
            new ImportCustomersConfig(config).AuthenticationMethod.Authenticate(client).GetAwaiter().GetResult();
            Assert.Equal("Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes("user:pw")), client.DefaultRequestHeaders.Authorization.ToString());
            config.Parameter4 = "OAuth";
            // OAuth yields MicrosoftEntraId, whose credentials take the tenant from the URL's
            // fifth piece.
            var entra = Assert.IsType<MicrosoftEntraId>(new ImportCustomersConfig(config).AuthenticationMethod);
            // the token is asked of the tenant the URL names
            Assert.Equal("t1", ((IOauth2Credentials)typeof(MicrosoftEntraId).GetField("_credentials", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(entra)).TenantId);
            // An unknown name throws ArgumentException, while a numeric string throws
            // NotImplementedException instead.
            config.Parameter4 = "ntlm";
            Assert.Throws<ArgumentException>(() => new ImportCustomersConfig(config).AuthenticationMethod);
            config.Parameter4 = "3";
            Assert.Throws<NotImplementedException>(() => new ImportCustomersConfig(config).AuthenticationMethod);
        }
    }
}

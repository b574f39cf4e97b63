/*
 * Checks that the portal client signs in once, reuses the returned token for later calls, and
 * sends each export's request body as JSON. It does this by recording every request a custom
 * handler receives.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.Tests
{
    /// <summary>The client's host is fixed in the code, so its HttpClient gets a handler that answers in its place
    /// (nothing in the tree calls the client yet: the export-environments worker is absent).</summary>
    public class PortalAdminApiClientTests
    {
        class Handler : HttpMessageHandler
        {
            public readonly List<string> Log = new List<string>();
            protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage r, CancellationToken token)
            {
                // Records the method, full URL, Authorization, the single X-Requesting-System
                // value (Single throws if it is absent or repeated) and the body.
                Log.Add($"{r.Method} {r.RequestUri} {r.Headers.Authorization} {r.Headers.GetValues("X-Requesting-System").Single()} {(r.Content == null ? "" : await r.Content.ReadAsStringAsync())}");
                // The sign-in path gets a token, and every other path gets the number 42, which
                // both exports return as their id.
                return new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(r.RequestUri.AbsolutePath.EndsWith("authenticateuser") ? "{\"token\":\"t1\"}" : "42") };
            }
        }

        [Fact]
        public async Task ExportsAuthenticateOnceThenSendTheTokenAndTheJsonBody()
        {
            var handler = new Handler();
            var client = new PortalAdminApiClient.PortalAdminApiClient(NullLogger<PortalAdminApiClient.PortalAdminApiClient>.Instance, new HttpClient(handler));

            Assert.Equal(42, await client.ExportCompany(new CreateCompanyRequest { Data = new CreateCompanyDataRequest { CompanyName = "C", VatNumber = "556" } }));
            Assert.Equal(42, await client.ExportInstallation(new CreateInstallationRequest { Data = new CreateInstallationDataRequest { CompanyId = 42, EnvironmentName = "E" } }));

            // One sign-in serves both exports.
            Assert.Equal(3, handler.Log.Count);
            // The sign-in request itself carries a fixed bearer value rather than a token.
            Assert.StartsWith("POST https://auth.portal.example/api/Authentication/authenticateuser Bearer REKYL {\"username\":", handler.Log[0]);
            Assert.StartsWith("POST https://admin.portal.example/api/Companies Bearer t1 REKYL {\"data\":{\"companyName\":\"C\",\"fiscalId\":\"556\",", handler.Log[1]);
            // An exact match, so any added or reordered field in the installation body fails the
            // test.
            Assert.Equal("POST https://admin.portal.example/api/Endpoints Bearer t1 REKYL {\"data\":{\"companyId\":42,\"endpointName\":\"E\",\"properties\":null,\"systemId\":5}}", handler.Log[2]);
        }
    }
}

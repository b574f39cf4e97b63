/*
 * Drives the v2 client against a LocalServer. It lists logs with a query parameter and an
 * authorization header, gets a 404 reported as a failed result instead of an exception, and posts
 * a cabinet file as a multipart body.
 */
using Melroro.Tests;
using System;
using System.Linq;
using System.Net.Http;
using Quarato.Shared.Enums;
using Xunit;

namespace Quarato.ApiClient.Tests
{
    public class V2RoutesTests
    {
        [Fact]
        public void ListsLogsPostsCabinetFileWithBasicAuthAndReportsErrors()
        {
            string posted = null;
            using (var server = new LocalServer(c =>
            {
                // A request matches only with this exact Authorization value, which the client
                // builds from the credentials a and b given below.
                if (c.Request.Url.PathAndQuery == "/v2/cabinets/cab1/logs?IdFrom=5" && c.Request.Headers["Authorization"] == "BASIC YTpi")
                    LocalServer.Reply(c, 200, "[{\"Id\":6,\"KeyTag\":\"k\",\"LogType\":3}]");
                else if (c.Request.Url.PathAndQuery == "/v2/cabinetfiles" && c.Request.Headers["Authorization"] == "BASIC YTpi")
                    LocalServer.Reply(c, 200, posted = LocalServer.Body(c));
                else
                    LocalServer.Reply(c, 404, "");
            }))
            {
                var client = new QuaratoApiClientV2("a", "b", new HttpClient { BaseAddress = new Uri(server.Url) });
                // idFrom: 5 is sent as the query string IdFrom=5.
                var logs = client.Logs.List("cab1", idFrom: 5).GetAwaiter().GetResult();
                Assert.True(logs.Success);
                var log = logs.Result.Single();
                Assert.Equal(6, log.Id);
                // The JSON value 3 maps to LogType.Take.
                Assert.Equal(LogType.Take, log.LogType);

                // cab2 has no route, so the 404 comes back as a result with IsNotFound set.
                var missing = client.Logs.List("cab2").GetAwaiter().GetResult();
                Assert.False(missing.Success);
                Assert.True(missing.IsNotFound);

                Assert.True(client.CabinetFiles.Post("cab1", new byte[] { 123, 125 }).GetAwaiter().GetResult().Success);
                // The part headers have no quotes, and the file is sent under the name
                // cabinet.json.
                Assert.Contains("name=File; filename=cabinet.json", posted);
                Assert.Contains("{}", posted);
                Assert.Contains("name=CabinetId", posted);
            }
        }
    }
}

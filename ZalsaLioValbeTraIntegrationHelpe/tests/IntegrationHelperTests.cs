/*
 * Checks that the v1 IntegrationHelper, pointed at a LocalServer, fetches a new bearer token after
 * a 401 and retries, in FileExists and UploadFiles; the handler and the asserts share the counters
 * and the captured body.
 */
using Melroro.Tests;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Xunit;
using ZalsaLio.ValbeTra.IntegrationHelper.Extensions.Webclient;

namespace ZalsaLio.ValbeTra.IntegrationHelper.Tests
{
    public class IntegrationHelperTests
    {
        [Fact]
        public void AuthenticatesAgainOn401AndRewindsUploadBeforeRetry()
        {
            // Each token request increments tokens, so the replies carry t1, t2, t3 in order.
            int tokens = 0, posts = 0;
            string uploaded = null;
            using (var server = new LocalServer(c =>
            {
                var path = c.Request.Url.AbsolutePath;
                var body = LocalServer.Body(c);
                // Token t1 is refused for a.txt, so FileExists passes only after getting t2.
                if (path == "/Authentication/token")
                    LocalServer.Reply(c, 200, $"{{\"token_type\":\"Bearer\",\"access_token\":\"t{++tokens}\",\"expires_in\":3600}}");
                else if (path == "/project/1/files/filer/a.txt")
                    LocalServer.Reply(c, c.Request.Headers["Authorization"] == "Bearer t1" ? 401 : 200, "");
                else if (path == "/project/1/files/filer" && ++posts > 1)
                {
                    // The first POST (posts 1) falls through to 401; only the retried body is
                    // kept, so "hello" appears only if the stream was rewound.
                    uploaded = body;
                    LocalServer.Reply(c, 200, "");
                }
                else
                    LocalServer.Reply(c, path.EndsWith("b.txt") ? 404 : 401, "");
            }))
            {
                var helper = v1.IntegrationHelper.Instance(server.Url, "user", "pass");
                Assert.True(helper.FileExists("project/1/files/filer/a.txt"));
                Assert.Equal(2, tokens);

                helper.UploadFiles("project/1/files/filer", new List<UploadFile>
                {
                    new UploadFile { Filename = "b.txt", Stream = new MemoryStream(Encoding.UTF8.GetBytes("hello")) }
                });
                // The 401 on the first upload cost one more token.
                Assert.Equal(3, tokens);
                // multipart lines end in CRLF on every platform (a server refuses the LF-only body Mono's NewLine gave)
                Assert.Contains("filename=\"b.txt\"\r\nContent-Type: application/octet-stream\r\n\r\nhello\r\n--", uploaded);
            }
        }
    }
}

/*
 * Tests RestApiCaller against a LocalServer that answers real HTTP requests. The first test checks
 * that GetData joins the base URL to the request path, sends the authorization header and reads
 * the JSON reply, and that a failing status becomes a RequestException carrying the URL and
 * response body. The second checks the raw multipart bytes the server receives from an upload.
 */
using Melroro.Tests;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Exceptions;
using Melroro.Tools.RestApi.Extensions.WebClient;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using System.Text;
using Xunit;

namespace Melroro.Tools.RestApi.Tests
{
    public class RestApiCallerTests
    {
        /// <summary>
        /// A minimal subclass that only passes the base URL on to RestApiCaller.
        /// </summary>
        class Caller : RestApiCaller
        {
            public Caller(string baseUrl) : base(baseUrl) { }
        }

        class Item
        {
            public string Name { get; set; }
        }

        [Fact]
        public void GetDataReadsJsonAndWrapsHttpErrors()
        {
            using (var server = new LocalServer(c =>
            {
                // Only this exact path with this exact header value gets a 200. Every other
                // request, items/2 included, gets a 500 with an HTML body.
                if (c.Request.Url.AbsolutePath == "/api/items/1" && c.Request.Headers["Authorization"] == "Bearer t")
                    LocalServer.Reply(c, 200, "{\"name\":\"x\"}");
                else
                {
                    c.Response.ContentType = "text/html";
                    LocalServer.Reply(c, 500, "<html><body><p>broken</p></body></html>");
                }
            }))
            {
                // The base URL ends in a slash, so the relative path items/1 reaches /api/items/1.
                var caller = new Caller(server.Url + "api/");
                // The reply's lowercase "name" field fills the Name property.
                Assert.Equal("x", caller.GetData<Item>(new GetRequest("items/1", new HeaderAuthorization("Bearer", "t"))).Name);
                var e = Assert.Throws<RequestException>(() => caller.GetData<Item>(new GetRequest("items/2", null)));
                Assert.Contains("api/items/2", e.Message);
                // The HTML error page is reduced to its text, so only "broken" is expected after
                // trimming.
                Assert.Equal("broken", ((string)e.Data["ResponseBody"]).Trim());
            }
        }

        [Fact]
        public void UploadFilesEndsEveryMultipartLineInCrLf()
        {
            string uploaded = null;
            using (var server = new LocalServer(c =>
            {
                // The body is captured on the server's thread and checked after the call returns.
                uploaded = LocalServer.Body(c);
                LocalServer.Reply(c, 200, "ok");
            }))
            {
                var caller = new Caller(server.Url + "api/");
                var file = new UploadFile("file", "a.txt", Encoding.UTF8.GetBytes("hello"), "text/plain");
                Assert.Equal("ok", caller.UploadFiles<string>(new UploadFileRequest("files", null, new[] { file })));
                // The fragment checks that each part header and the file content end in CRLF, with
                // a blank line before the content. The trailing "--" is the start of the closing
                // delimiter.
                Assert.Contains("\r\nContent-Disposition: form-data; name=\"file\"; filename=\"a.txt\"\r\nContent-Type: text/plain\r\n\r\nhello\r\n--", uploaded);
            }
        }
    }
}

/*
 * Checks AbstractApiClient's request building against a local HTTP server. The handler records
 * what arrived and answers 200 with JSON only to POST; any other method gets 400. This covers the
 * query, bearer header and JSON body on success, and the ApiException raised on failure.
 */
using Melroro.Tests;
using System;
using System.Net;
using System.Net.Http;
using Xunit;
using ZalsaLio.Infrastructure.ApiClient.Authentication;

namespace ZalsaLio.Infrastructure.ApiClient.Tests
{
    public class ApiRequestTests
    {
        /// <summary>
        /// A minimal subclass that only passes the HttpClient to the base.
        /// </summary>
        class Client : AbstractApiClient
        {
            public Client(HttpClient httpClient) : base(httpClient) { }
        }

        class Item
        {
            public string Name { get; set; }
        }

        [Fact]
        public void SendsAuthenticatedJsonRequestAndWrapsFailures()
        {
            string seen = null;
            using (var server = new LocalServer(c =>
            {
                // Path with query, Authorization header and body are joined into one string, so a
                // single assert can check all three.
                seen = c.Request.Url.PathAndQuery + " " + c.Request.Headers["Authorization"] + " " + LocalServer.Body(c);
                var ok = c.Request.HttpMethod == "POST";
                LocalServer.Reply(c, ok ? 200 : 400, ok ? "{\"name\":\"out\"}" : "bad");
            }))
            {
                var client = new Client(new HttpClient { BaseAddress = new Uri(server.Url) }) { Authentication = new BearerTokenAuthentication("t") };
                var item = client.Post("api/items").QueryParam("q", "a b").WithJson(new Item { Name = "in" }).ToJson<Item>().GetAwaiter().GetResult();
                Assert.Equal("out", item.Name);
                // The space in "a b" is sent as %20, the token as "Bearer t", and the body with
                // the camel-case key "name".
                Assert.Equal("/api/items?q=a%20b Bearer t {\"name\":\"in\"}", seen);

                // The GET gets 400, which surfaces as ApiException carrying the status code and
                // the raw response text.
                var e = Assert.Throws<ApiException>(() => client.Get("api/items").ToText().GetAwaiter().GetResult());
                Assert.Equal(HttpStatusCode.BadRequest, e.StatusCode);
                Assert.Equal("bad", e.ResponseData);
            }
        }
    }
}

/*
 * Runs the OAuth sync against a local HTTP server that plays the admin API, then checks the
 * requests the service sent. The helper records each request as method, path and body. It answers
 * GET with the given status and listing, and answers every other method with 200. It then runs the
 * service with a salesman repository over the test database. Each test first inserts salesman rows
 * whose identities carry a random suffix, and the same suffix serves as the system id.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.Salesman;

namespace ZalsaLio.BackgroundWorkers.Oauth.Tests;

public class OauthSyncServiceTests
{
    // Stands in for the admin API; answers the listing for this system with status and body.
    static async Task<List<string>> Sync(string system, int status, string listing)
    {
        var requests = new List<string>();
        using var server = new LocalServer(c =>
        {
            // GET and DELETE carry no body, so their recorded text ends in a trailing space, as
            // the expected strings show.
            lock (requests) requests.Add(c.Request.HttpMethod + " " + c.Request.Url.AbsolutePath + " " + LocalServer.Body(c));
            LocalServer.Reply(c, c.Request.HttpMethod == "GET" ? status : 200, listing);
        });
        var options = new SystemOptions { DatabaseConnectionString = Db.Dsn, ApiAdmin = server.Url, SystemId = system };
        await new OauthSyncService(new SalesmanRepository(options, null, null), options, new HttpClient()).Sync();
        return requests;
    }

    [Fact]
    public async Task MissingIdentitiesAreAddedAndThoseNoSalesmanHasAreDeleted()
    {
        var u = Db.Random.Next().ToString();
        Db.Insert("salesman", "str_name, str_oauth_identity", "o" + u, "keep" + u);
        Db.Insert("salesman", "str_name, str_oauth_identity", "o" + u, "new" + u);

        var requests = await Sync(u, 200, $"[{{\"id\":7,\"oauthIdentity\":\"gone{u}\"}},{{\"id\":8,\"oauthIdentity\":\"keep{u}\"}}]");

        Assert.Equal("GET /api/oauth/" + u + " ", requests[0]);
        Assert.Contains($"POST /api/oauth {{\"SystemId\":\"{u}\",\"OauthIdentity\":\"new{u}\"}}", requests);
        // keep{u} is registered as id 8 and is also held by a salesman, so it must get no POST,
        // and id 8 no DELETE.
        Assert.DoesNotContain(requests, r => r.Contains("keep" + u) && r.StartsWith("POST"));
        Assert.Contains("DELETE /api/oauth/7 ", requests);
        Assert.DoesNotContain("DELETE /api/oauth/8 ", requests);
    }

    [Fact]
    public async Task EveryIdentityIsAddedWhenTheSystemHasNoOauthRegistered()
    {
        var u = Db.Random.Next().ToString();
        Db.Insert("salesman", "str_name, str_oauth_identity", "o" + u, "first" + u);

        var requests = await Sync(u, 404, "");

        Assert.Contains($"POST /api/oauth {{\"SystemId\":\"{u}\",\"OauthIdentity\":\"first{u}\"}}", requests);
        Assert.DoesNotContain(requests, r => r.StartsWith("DELETE"));
    }
}

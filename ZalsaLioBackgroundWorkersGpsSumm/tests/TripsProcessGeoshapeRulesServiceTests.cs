/*
 * Runs the trips rule service with the test class as both the HTTP client factory and the handler,
 * so every request is recorded instead of sent. xUnit builds a new class instance for each test,
 * so the request list and the status start fresh each time. The status of the geoshape call can be
 * switched to check that a failure stops the run.
 */
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.GpsSummaryGeoshapeRuleInvoke.Tests
{
    // The API host is named in the code (MELRORO_HOSTS is unset here), so the factory's clients answer in-process
    // (status for each path) instead of sending.
    public class TripsProcessGeoshapeRulesServiceTests : HttpMessageHandler, IHttpClientFactory
    {
        /// <summary>
        /// Each request's method and URL, with its API-KEY header values joined.
        /// </summary>
        readonly List<(string url, string key)> _requests = new List<(string, string)>();
        HttpStatusCode _geoshapeStatus = HttpStatusCode.OK;

        public HttpClient CreateClient(string name) => new HttpClient(this);

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // GetValues throws if the API-KEY header is missing.
            _requests.Add((request.Method + " " + request.RequestUri, string.Join(",", request.Headers.GetValues("API-KEY"))));
            // Only the geoshape path uses the switchable status; all other paths answer OK.
            var status = request.RequestUri.AbsolutePath.EndsWith("ProcessGeoshapeRules") ? _geoshapeStatus : HttpStatusCode.OK;
            return Task.FromResult(new HttpResponseMessage(status) { Content = new StringContent("done") });
        }

        Task<bool> Run()
        {
            // Makes sure a system salesman exists before it gets a hash.
            if (Db.Scalar("select count(*) from salesman where str_name = 'system'") is 0)
                Db.Insert("salesman", "str_name", "system");
            // The random hash is written only where none is set, so a hash the system user already
            // has is kept.
            Db.Scalar("update salesman set str_quicklogin_hash = @p0 where str_name = 'system' and str_quicklogin_hash is null", "h" + Db.Random.Next());
            return new TripsProcessGeoshapeRulesService(new SystemOptions { DatabaseConnectionString = Db.Dsn }, this, NullLogger<TripsProcessGeoshapeRulesService>.Instance).Run();
        }

        [Fact]
        public async Task RunAsksTheSystemsApiToProcessGeoshapeRulesThenSpeedLimitsWithTheSystemUsersHash()
        {
            Assert.True(await Run());

            // The URL embeds the systemid setting from meta_setting.
            var api = $"POST https://api.example/{Db.Scalar("select str_value from meta_setting where str_property = 'systemid'")}/v1/trips/";
            var hash = (string)Db.Scalar("select str_quicklogin_hash from salesman where str_name = 'system'");
            // Order matters: geoshape rules first, then speed limit, both keyed with the system
            // user's hash.
            Assert.Equal(new[] { (api + "ProcessGeoshapeRules", hash), (api + "ProcessSpeedLimit", hash) }, _requests);
        }

        [Fact]
        public async Task AFailedGeoshapeCallEndsTheRunAsFailedBeforeTheSpeedLimitCall()
        {
            _geoshapeStatus = HttpStatusCode.InternalServerError;

            Assert.False(await Run());

            // Only the geoshape call went out; the speed-limit call was never made.
            Assert.Single(_requests);
        }
    }
}

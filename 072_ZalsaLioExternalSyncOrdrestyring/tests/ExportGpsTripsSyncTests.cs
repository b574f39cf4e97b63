using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json.Linq;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Ordrestyring.Api;
using ZalsaLio.ExternalSync.Ordrestyring.Exports.GpsEntries;
using ZalsaLio.Infrastructure.GpsTrips;

namespace ZalsaLio.ExternalSync.Ordrestyring.Tests
{
    // No factory claims type 323, so the sync is built by hand as a factory would.
    public class ExportGpsTripsSyncTests
    {
        [Fact]
        public void RunCreatesTripsTheServiceLacksAndRelinksTheOnesItHas()
        {
            var company = Db.Random.Next(1000000, int.MaxValue);
            var vehicle = Db.Insert("vehicle", "str_name,str_licenseplate,int_company", "Van 1", "ABC123", company);
            var driver = Db.Insert("salesman", "str_username", "kalle@firma.test");
            var wo = Db.Insert("workorder", "str_external_reference,int_status", "4711", 0);
            int Trip(int category) => Db.Insert("gps_summary", "int_resourcetype,int_resource,int_salesman,int_workorder,int_category,dec_distance,time_start",
                5, vehicle, driver, wo, category, 12.34m, new DateTime(1970, 1, 2));
            int known = Trip(0), fresh = Trip(1);
            Trip(-1);

            var requests = new List<(string auth, JObject body)>();
            using var server = new LocalServer(c =>
            {
                var body = JObject.Parse(LocalServer.Body(c));
                lock (requests) requests.Add((c.Request.Headers["Authorization"], body));
                var items = requests.Count == 1 ? $"[{{\"id\":77,\"caseNumber\":\"1\",\"externalId\":\"MELRORO: {known}\"}}]" : "[]";
                LocalServer.Reply(c, 200, $"{{\"data\":{{\"gpsEntriesPaginated\":{{\"items\":{items}}}}}}}");
            });
            var config = new ExportGpsTripsSyncConfig(new ExternalSyncConfig { Company = company, Created = new DateTime(2000, 1, 1), Parameter1 = server.Url, Parameter2 = "tok" });
            var sync = new ExportGpsTripsSync(new OrdrestyringApi(config.Url, config.Token, NullLogger.Instance),
                new GpsTripsRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn }), config, NullLogger.Instance);

            Assert.True(sync.Run().Changes);

            Assert.Equal(4, requests.Count);
            Assert.All(requests, r => Assert.Equal("Bearer tok", r.auth));
            Assert.Contains($"externalIds: [\"MELRORO: {known}\", \"MELRORO: {fresh}\"]", (string)requests[0].body["query"]);
            var created = (JArray)requests[2].body["variables"]["input"];
            Assert.Equal($"MELRORO: {fresh}", (string)Assert.Single(created)["externalId"]);
            Assert.Equal(("kalle", 12340, 4711, 86400, "ABC123"), ((string)created[0]["car"], (int)created[0]["distance"], (int)created[0]["caseId"], (int)created[0]["startTime"], (string)created[0]["carRegistrationNumber"]));
            Assert.Contains("updateGpsEntry(input: {gpsId: 77, caseId: 4711})", (string)requests[3].body["query"]);
        }
    }
}

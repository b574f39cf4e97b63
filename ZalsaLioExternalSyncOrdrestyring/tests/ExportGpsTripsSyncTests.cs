/*
 * An integration test of the GPS trip export, run through the container's strategy. It inserts a
 * vehicle, a driver, a work order and four trips, and a local server answers the GraphQL requests.
 * The first reply lists two of the trips as already known. The test then checks the lookup query,
 * the one created entry and the one relink.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Ordrestyring.Tests
{
    // The container's strategy builds the sync of type 323; one LocalServer stands in for the GraphQL endpoint.
    public class ExportGpsTripsSyncTests
    {
        [Fact]
        public void RunCreatesTripsTheServiceLacksAndRelinksTheOnesItHasThatHaveAWorkorder()
        {
            var company = Db.Random.Next(1000000, int.MaxValue);
            var vehicle = Db.Insert("vehicle", "str_name,str_licenseplate,int_company", "Van 1", "ABC123", company);
            var driver = Db.Insert("salesman", "str_username", "kalle@firma.test");
            var wo = Db.Insert("workorder", "str_external_reference,int_status", "4711", 0);
            // Each trip is on resource type 5, has distance 12.34 and starts one day after the
            // Unix epoch, and the helper returns its id.
            int Trip(int category, object workorder) => Db.Insert("gps_summary", "int_resourcetype,int_resource,int_salesman,int_workorder,int_category,dec_distance,time_start",
                5, vehicle, driver, workorder, category, 12.34m, new DateTime(1970, 1, 2));
            // The first and third trips have category 0, the second category 1; the third has no
            // work order.
            int known = Trip(0, wo), fresh = Trip(1, wo), knownWithoutWorkorder = Trip(0, null);
            // A category -1 trip, which must not show up in the externalIds lookup.
            Trip(-1, wo);

            var requests = new List<(string auth, JObject body)>();
            using var server = new LocalServer(c =>
            {
                var body = JObject.Parse(LocalServer.Body(c));
                lock (requests) requests.Add((c.Request.Headers["Authorization"], body));
                // Only the first request, the lookup, gets items: known as id 77 and
                // knownWithoutWorkorder as id 78.
                var items = requests.Count == 1 ? $"[{{\"id\":77,\"caseNumber\":\"1\",\"externalId\":\"MELRORO: {known}\"}},{{\"id\":78,\"externalId\":\"MELRORO: {knownWithoutWorkorder}\"}}]" : "[]";
                LocalServer.Reply(c, 200, $"{{\"data\":{{\"gpsEntriesPaginated\":{{\"items\":{items}}}}}}}");
            });
            var config = new ExternalSyncConfig { ResourceType = 323, Company = company, Created = new DateTime(2000, 1, 1), Parameter1 = server.Url, Parameter2 = "tok" };
            var sync = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config);

            Assert.True(sync.Run().Changes);

            Assert.Equal(4, requests.Count);
            Assert.All(requests, r => Assert.Equal("Bearer tok", r.auth));
            Assert.Contains($"externalIds: [\"MELRORO: {known}\", \"MELRORO: {fresh}\", \"MELRORO: {knownWithoutWorkorder}\"]", (string)requests[0].body["query"]);
            var created = (JArray)requests[2].body["variables"]["input"];
            Assert.Equal($"MELRORO: {fresh}", (string)Assert.Single(created)["externalId"]);
            // Distance 12.34 is sent as 12340, one day as 86400 seconds, the car as the username's
            // part before "@", and caseId 4711 from the work order's external reference.
            Assert.Equal(("kalle", 12340, 4711, 86400, "ABC123"), ((string)created[0]["car"], (int)created[0]["distance"], (int)created[0]["caseId"], (int)created[0]["startTime"], (string)created[0]["carRegistrationNumber"]));
            // Only id 77 is relinked; id 78 has no work order, which is why there are four
            // requests in all.
            Assert.Contains("updateGpsEntry(input: {gpsId: 77, caseId: 4711})", (string)requests[3].body["query"]);
        }
    }
}

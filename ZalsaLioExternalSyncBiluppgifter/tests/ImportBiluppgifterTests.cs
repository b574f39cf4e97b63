/*
 * The vehicle import job is run once, against the test database and a LocalServer that answers
 * each API path with prepared JSON. Four companies are seeded to cover the cases: two flagged
 * companies with an organisation number and a personal number, a flagged company with an empty id,
 * and an unflagged one. The test then checks which lookups were requested, the vehicle row created
 * from the API data, which plates were queued, and the owner, VIN and text fields mapped onto the
 * imported vehicle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.Biluppgifter.Tests
{
    /// <summary>The API's host is fixed in the code: MELRORO_HOSTS points it at a LocalServer answering JSON per request
    /// path ("{}" where none is given, as for an empty lookup).</summary>
    public class ImportBiluppgifterTests
    {
        [Fact]
        public void ImportLooksUpFlaggedCompaniesByOrgnrOrPnrAndStoresVehiclesOwnerAndInspection()
        {
            // The random eight digits make every id and plate unique to this run.
            var n = new Random().Next(10000000, 99999999);
            string orgnr = "55" + n, pnr = "19" + n + "00", plate = "R" + n, fresh = "F" + n, manual = "M" + n, skipped = "S" + n;
            company org = new company { str_corporateidno = orgnr, int_vehiclesyncflag = 1 }, person = new company { str_corporateidno = pnr, int_vehiclesyncflag = 1 },
                noId = new company { str_corporateidno = "", int_vehiclesyncflag = 1 }, unflagged = new company { str_corporateidno = "66" + n, int_vehiclesyncflag = 0 };
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                db.company.AddRange(new[] { org, person, noId, unflagged });
                // The companies are saved first, because the vehicles below need their generated
                // ids.
                db.SaveChanges();
                db.vehicle.Add(new vehicle { int_company = org.id, str_licenseplate = manual, int_deleted = 0 });
                db.vehicle.Add(new vehicle { int_company = noId.id, str_licenseplate = skipped, int_deleted = 0 });
                // Queued by an earlier run, as the repository queues a plate: its dates unset (0001-01-01).
                db.imported_vehicle.Add(new imported_vehicle { LicensePlate = plate });
                db.SaveChanges();
            }
            var log = new List<string>();
            var json = new Dictionary<string, string>();
            Func<string, string> vehicle = p => "{\"attributes\":{\"regno\":\"" + p + "\"},\"basic\":{\"data\":{\"make\":\"Volvo\"}},\"technical\":{\"data\":{\"number_of_passengers\":4}},\"status\":{\"data\":{\"status\":3}},\"inspection\":{\"data\":{}}}";
            // The organisation lookup lists the plate queued earlier and one new plate.
            json["company/orgnr/" + orgnr + "?limit=100"] = "{\"data\":{\"vehicles\":{\"data\":[" + vehicle(plate) + "," + vehicle(fresh) + "]}}}";
            json["vehicle/regno/" + plate + "?include=owner"] = "{\"data\":{\"owner\":{\"data\":{\"type\":\"company\",\"attributes\":{\"orgnr\":" + orgnr + "}}}}}";
            json["vehicle/regno/" + plate] = "{\"data\":{\"attributes\":{\"regno\":\"" + plate + "\",\"vin\":\"VIN" + n + "\"},\"basic\":{\"data\":{}},\"status\":{\"data\":{\"origin_code\":4,\"first_registered\":\"2014-05-01\",\"first_on_swedish_roads\":\"2014-05-01\"}}}}";
            json["vehicle/regno/" + plate + "?include=basic"] = "{\"data\":{\"basic\":{\"data\":{\"type\":\"PB\"}}}}";
            json["vehicle/regno/" + plate + "?include=inspection"] = "{\"data\":{\"inspection\":{\"data\":{\"latest_inspection\":\"2026-01-10\",\"inspection_valid_until\":\"2099-01-10\"}}}}";
            json["vehicle/regno/" + plate + "?include=technical"] = "{\"data\":{\"technical\":{\"data\":{}}}}";

            IExternalSyncResult result;
            using (var api = new LocalServer(c =>
            {
                // RawUrl keeps the query string, so the keys above include "?include=..." and
                // "?limit=100".
                var endpoint = c.Request.RawUrl.Substring("/api/v1/".Length);
                lock (log) log.Add(endpoint);
                LocalServer.Reply(c, 200, json.TryGetValue(endpoint, out var j) ? j : "{}");
            }))
            {
                Environment.SetEnvironmentVariable("MELRORO_HOSTS", "api.biluppgifter.se=" + api.Url);
                // Only the resource type is given, so the job finds the flagged companies itself.
                result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 294 }).Run();
            }

            Assert.True(result.Changes);
            Assert.Contains("person/pnr/" + pnr + "?limit=100", log);
            // No request may mention the unflagged company's number.
            Assert.DoesNotContain(log, e => e.Contains("66" + n));
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var added = db.vehicle.Single(v => v.str_licenseplate == plate);
                // A number_of_passengers of 4 must come out as 5 seats, and the make and status
                // are copied across.
                Assert.Equal((org.id, "Volvo", 5, 3), (added.int_company, added.str_brand, added.int_seats, added.int_status));
                // The org company's manual plate is queued, but the plate of the company with no
                // id is not.
                Assert.Equal(new[] { fresh, manual, plate }, db.imported_vehicle.Where(v => new[] { plate, fresh, manual, skipped }.Contains(v.LicensePlate)).Select(v => v.LicensePlate).OrderBy(p => p).ToArray());
                var imported = db.imported_vehicle.Where(v => v.LicensePlate == plate).Select(v => new { v.Owner, v.CompanyId, v.Vin, v.origin, v.inspectionstatus, v.type }).Single();
                // Origin code 4, the valid inspection and type "PB" must map to these stored
                // texts.
                Assert.Equal((orgnr, org.id, "VIN" + n, "Tidigare registrerad i Sverige", "Godkänd", "Personbil"),
                    (imported.Owner, imported.CompanyId, imported.Vin, imported.origin, imported.inspectionstatus, imported.type));
            }
        }
    }
}

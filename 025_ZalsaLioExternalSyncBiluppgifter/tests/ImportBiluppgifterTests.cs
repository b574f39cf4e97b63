using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using Melroro.Tools.RestApi.Interfaces;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Biluppgifter.Imports;
using Api = ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.BiluppgifterApi;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.Biluppgifter.Tests
{
    /// <summary>The API's host and token are fixed in the code, so the register is faked below the HTTP call: the part's own
    /// BiluppgifterApi with GetData answering canned JSON per request path ("{}" where none is given, as for an empty lookup).</summary>
    public class ImportBiluppgifterTests
    {

        class FakeApi : Api
        {
            public readonly List<string> Log = new List<string>();
            public readonly Dictionary<string, string> Json = new Dictionary<string, string>();
            public FakeApi() : base(NullLogger<Api>.Instance) { }
            public override T GetData<T>(IGetRequest request)
            {
                Log.Add(request.Endpoint);
                return JsonSerializer.Deserialize<T>(Json.TryGetValue(request.Endpoint, out var j) ? j : "{}", new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
            }
        }

        [Fact]
        public void ImportLooksUpFlaggedCompaniesByOrgnrOrPnrAndStoresVehiclesOwnerAndInspection()
        {
            var n = new Random().Next(10000000, 99999999);
            string orgnr = "55" + n, pnr = "19" + n + "00", plate = "R" + n, fresh = "F" + n, manual = "M" + n, skipped = "S" + n;
            company org = new company { str_corporateidno = orgnr, int_vehiclesyncflag = 1 }, person = new company { str_corporateidno = pnr, int_vehiclesyncflag = 1 },
                noId = new company { str_corporateidno = "", int_vehiclesyncflag = 1 }, unflagged = new company { str_corporateidno = "66" + n, int_vehiclesyncflag = 0 };
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                db.company.AddRange(new[] { org, person, noId, unflagged });
                db.SaveChanges();
                db.vehicle.Add(new vehicle { int_company = org.id, str_licenseplate = manual, int_deleted = 0 });
                db.vehicle.Add(new vehicle { int_company = noId.id, str_licenseplate = skipped, int_deleted = 0 });
                // Queued by an earlier run: the repository queues plates with unset (0001-01-01) dates that a DATETIME column can't give back.
                var d = new DateTime(2020, 1, 1);
                db.imported_vehicle.Add(new imported_vehicle { LicensePlate = plate, lastinspectiondate = d, inspectionvaliduntil = d, firstregistrationdate = d, firstdateintraffic = d });
                db.SaveChanges();
            }
            var api = new FakeApi();
            Func<string, string> vehicle = p => "{\"attributes\":{\"regno\":\"" + p + "\"},\"basic\":{\"data\":{\"make\":\"Volvo\"}},\"technical\":{\"data\":{\"number_of_passengers\":4}},\"status\":{\"data\":{\"status\":3}},\"inspection\":{\"data\":{}}}";
            api.Json["company/orgnr/" + orgnr + "?limit=100"] = "{\"data\":{\"vehicles\":{\"data\":[" + vehicle(plate) + "," + vehicle(fresh) + "]}}}";
            api.Json["vehicle/regno/" + plate + "?include=owner"] = "{\"data\":{\"owner\":{\"data\":{\"type\":\"company\",\"attributes\":{\"orgnr\":" + orgnr + "}}}}}";
            api.Json["vehicle/regno/" + plate] = "{\"data\":{\"attributes\":{\"regno\":\"" + plate + "\",\"vin\":\"VIN" + n + "\"},\"basic\":{\"data\":{}},\"status\":{\"data\":{\"origin_code\":4,\"first_registered\":\"2014-05-01\",\"first_on_swedish_roads\":\"2014-05-01\"}}}}";
            api.Json["vehicle/regno/" + plate + "?include=basic"] = "{\"data\":{\"basic\":{\"data\":{\"type\":\"PB\"}}}}";
            api.Json["vehicle/regno/" + plate + "?include=inspection"] = "{\"data\":{\"inspection\":{\"data\":{\"latest_inspection\":\"2026-01-10\",\"inspection_valid_until\":\"2099-01-10\"}}}}";
            api.Json["vehicle/regno/" + plate + "?include=technical"] = "{\"data\":{\"technical\":{\"data\":{}}}}";

            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 294 };
            Assert.IsType<ImportBiluppgifter>(ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config));
            var result = new ImportBiluppgifterFactory(ProgramServices.Services.Value.GetRequiredService<IImportedVehicleService>(), api, NullLogger<ImportBiluppgifter>.Instance).Create(config).Run();

            Assert.True(result.Changes);
            Assert.Contains("person/pnr/" + pnr + "?limit=100", api.Log);
            Assert.DoesNotContain(api.Log, e => e.Contains("66" + n));
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var added = db.vehicle.Single(v => v.str_licenseplate == plate);
                Assert.Equal((org.id, "Volvo", 5, 3), (added.int_company, added.str_brand, added.int_seats, added.int_status));
                Assert.Equal(new[] { fresh, manual, plate }, db.imported_vehicle.Where(v => new[] { plate, fresh, manual, skipped }.Contains(v.LicensePlate)).Select(v => v.LicensePlate).OrderBy(p => p).ToArray());
                var imported = db.imported_vehicle.Where(v => v.LicensePlate == plate).Select(v => new { v.Owner, v.CompanyId, v.Vin, v.origin, v.inspectionstatus, v.type }).Single();
                Assert.Equal((orgnr, org.id, "VIN" + n, "Tidigare registrerad i Sverige", "Godkänd", "Personbil"),
                    (imported.Owner, imported.CompanyId, imported.Vin, imported.origin, imported.inspectionstatus, imported.type));
            }
        }
    }
}

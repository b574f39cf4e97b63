/*
 * Tests that run the voucher export through the container's strategy against a fake API, with two
 * queued sync rows: one with a numeric id and one with a non-numeric id. Only the numeric row may
 * call the API, and both outcomes must be written back to the database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.VehicleImportedVoucher.Tests
{
    /// <summary>Runs the export as the program does (the container's strategy picks the factory for the config) against a
    /// LocalServer standing in for the own API (API-KEY k).</summary>
    public class VehicleImportedVoucherTests
    {

        [Fact]
        public void ExportAsksTheApiForVouchersOfEachQueuedTimeReportAndStoresTheOutcome()
        {
            int company = new Random().Next(100000, int.MaxValue);
            // The non-numeric id "x" must fail before any request is made, while 123 becomes the
            // TimeReportId.
            ZalsaLio.EntityFramework.ExternalSync good = new ZalsaLio.EntityFramework.ExternalSync { int_company = company, int_objecttype = 25, str_data = "<id>123</id>" },
                bad = new ZalsaLio.EntityFramework.ExternalSync { int_company = company, int_objecttype = 25, str_data = "<id>x</id>" };
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn)) { db.ExternalSyncs.Add(good); db.ExternalSyncs.Add(bad); db.SaveChanges(); }
            var log = new List<string>();
            IExternalSyncResult result;
            using (var api = new LocalServer(c =>
            {
                lock (log) log.Add(c.Request.HttpMethod + " " + c.Request.Url.PathAndQuery + " " + LocalServer.Body(c));
                // Any request without API-KEY k gets a 401. Every answer carries an empty
                // vouchertask list, which drives the "No vouchers" outcome.
                LocalServer.Reply(c, c.Request.Headers["API-KEY"] == "k" ? 200 : 401, "{\"vouchertask\":[]}");
            }))
                result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 357, Company = company,
                    Parameter1 = api.Url, Parameter2 = "k", Parameter3 = "1", Parameter4 = "0" }).Run();

            Assert.True(result.Changes);
            // The call to Single proves exactly one request was made, so the bad row never reached
            // the API.
            Assert.EndsWith("/v1/time-report/commands/create-imported-voucher {\"CompanyId\":" + company + ",\"ExternalSyncId\":" + good.id + ",\"TimeReportId\":123,\"VoucherType\":1}", log.Single());
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var rows = db.ExternalSyncs.Where(x => x.int_company == company).ToList();
                var done = rows.Single(x => x.id == good.id);
                // The good row counts one attempt and is completed even though no voucher came
                // back.
                Assert.Equal(("No vouchers was imported", 1), (done.str_debugdata, done.int_attempts));
                Assert.NotNull(done.time_completed);
                var failed = rows.Single(x => x.id == bad.id);
                // The bad row stays open with its error recorded, rather than being completed.
                Assert.Null(failed.time_completed);
                Assert.Contains("Not able to trigger create voucher for timereport x", failed.str_error);
            }
        }
    }
}

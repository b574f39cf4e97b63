/*
 * Runs the supplier fraud list import twice through the program's container against a LocalServer
 * that serves CSV. The first run replaces the list with one row. The second run gets a malformed
 * extra row and must throw while leaving that row in place.
 */
using System;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.SupplierFraud.Tests
{
    /// <summary>The container's strategy builds the job; MELRORO_HOSTS points the reader's fixed address at a LocalServer.</summary>
    public class SupplierFraudTests
    {
        [Fact]
        public void ImportReplacesTheListWithTheCsvRowsAndABadRowLeavesItAsItWas()
        {
            var name = "h058 " + Guid.NewGuid();
            var nl = Environment.NewLine;
            // A header plus one row of nine semicolon-separated fields. The 120-character Bg value
            // is stored with length 100.
            var csv = "Namn;Bolag;Orgnr;Bg;Pg;Adress;Postort;Tel;Fax" + nl + name + ";AB;556677-8899;" + new string('1', 120) + ";pg;gata;ort;tel;fax" + nl;
            string asked = null;
            using var server = new LocalServer(c => { asked = c.Request.Url.PathAndQuery; LocalServer.Reply(c, 200, csv); });
            Environment.SetEnvironmentVariable("MELRORO_HOSTS", "www.svenskhandel.se=" + server.Url);
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 60 };
            IExternalSync Job() => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config);

            Assert.True(Job().Run().Changes);
            Assert.Equal("/sakerhetscenter/varningslistan/getcsv/?sortOrder=latest", asked);
            // The handler reads csv at request time, so this row reaches the second run. It has
            // only two fields.
            csv += "x;y" + nl;
            Assert.Throws<ArgumentException>(() => { Job().Run(); });

            // Single proves the failed run neither added rows nor cleared the first run's one.
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var row = db.supplier_fraud_list.Single();
                Assert.Equal((name, "556677-8899", 100, "gata", "ort", "fax"), (row.str_supplier_name, row.str_organisation_number, row.str_bgiro.Length, row.str_mailing_address, row.str_zip_city, row.str_fax));
            }
        }
    }
}

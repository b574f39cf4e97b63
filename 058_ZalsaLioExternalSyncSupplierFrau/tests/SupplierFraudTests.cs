using System;
using System.Linq;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.SupplierFraud.Imports;
using ZalsaLio.ExternalSync.SupplierFraud.Interfaces;
using ZalsaLio.ExternalSync.SupplierFraud.Parsers;
using ZalsaLio.Infrastructure.SupplierFraud;
using ZalsaLio.Services.SupplierFraud;

namespace ZalsaLio.ExternalSync.SupplierFraud.Tests
{
    /// <summary>The reader fetches a fixed outside address with no setting, so the tests hand the CSV in below it.</summary>
    public class SupplierFraudTests
    {
        class Reader : IDataReader { public string Csv; public string GetString() => Csv; }

        [Fact]
        public void ImportReplacesTheListWithTheCsvRowsAndABadRowLeavesItAsItWas()
        {
            var dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL") ?? throw new Exception("MELRORO_TEST_SQL is not set");
            var name = "h058 " + Guid.NewGuid();
            var nl = Environment.NewLine;
            var reader = new Reader { Csv = "Namn;Bolag;Orgnr;Bg;Pg;Adress;Postort;Tel;Fax" + nl + name + ";AB;556677-8899;" + new string('1', 120) + ";pg;gata;ort;tel;fax" + nl };
            var factory = new ImportSupplierFraudFactory(reader, new SvenskHandelVarningslistanCsvParser(),
                new SupplierFraudList(new SupplierFraudRepository(new SystemOptions { DatabaseConnectionString = dsn })));
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 60 };

            Assert.True(factory.AppliesTo(config));
            Assert.True(factory.Create(config).Run().Changes);
            reader.Csv += "x;y" + nl;
            Assert.Throws<ArgumentException>(() => { factory.Create(config).Run(); });

            using (var db = Entities.ConnectToSqlServer(dsn))
            {
                var row = db.supplier_fraud_list.Single();
                Assert.Equal((name, "556677-8899", 100, "fax"), (row.str_supplier_name, row.str_organisation_number, row.str_bgiro.Length, row.str_fax));
            }
        }
    }
}

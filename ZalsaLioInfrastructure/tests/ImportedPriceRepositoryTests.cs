/*
 * Checks that importing the same item and price list twice leaves a single imported_price row
 * holding the later price, using an item number padded out to 24 characters.
 */
using System;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.Infrastructure.ImportedPrice;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.ImportedPrice;

namespace ZalsaLio.Infrastructure.Tests
{
    public class ImportedPriceRepositoryTests
    {
        /// <summary>
        /// Test DTO; only No, Company, PriceList and Price are set.
        /// </summary>
        class PriceImport : IImportedPriceDto
        {
            public string No { get; set; }
            public int? Company { get; set; }
            public string PriceList { get; set; }
            public decimal? Price { get; set; }
            public int? NoDelete { get; set; }
            public Guid? Guid { get; set; }
            public DateTime? Start { get; set; }
            public DateTime? End { get; set; }
        }

        [Fact]
        public void ALongItemNumberImportedTwiceKeepsOnePriceRow()
        {
            var u = Db.Random.Next().ToString();
            var repo = new ImportedPriceRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn });
            // Random.Next has at most 10 digits, so "item-" plus the number is at most 15
            // characters and PadRight always fills it with '0' to exactly 24.
            var no = ("item-" + u).PadRight(24, '0');

            // Only the first import's return value is asserted; the second is judged by what the
            // table holds afterwards.
            Assert.True(repo.Import(new PriceImport { No = no, Company = 1, PriceList = "pl" + u, Price = 10m }));
            repo.Import(new PriceImport { No = no, Company = 1, PriceList = "pl" + u, Price = 12m });

            // The per-run price list name scopes both queries to this test's rows.
            Assert.Equal(1, Db.Scalar("select count(*) from imported_price where str_pricelist = @p0", "pl" + u));
            Assert.Equal(12m, Db.Scalar("select dec_price from imported_price where str_pricelist = @p0", "pl" + u));
        }
    }
}

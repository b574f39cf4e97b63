/*
 * Checks that SetLocalSum stores an invoice total converted at the given rate, rounded to two
 * decimals.
 */
using System;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.SupplierInvoice;

namespace ZalsaLio.Infrastructure.Tests
{
    public class SupplierInvoiceRepositoryTests
    {
        [Fact]
        public void SetLocalSumStoresTheTotalAtTheRate()
        {
            var repo = new SupplierInvoiceRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn }, null);
            var id = Db.Insert("supplierinvoice", "dec_total,str_currency_code", 200m, "EUR");

            repo.SetLocalSum(id, 11.2512345678m);

            // 200 × 11.2512345678 = 2250.24691356, which is stored as 2250.25.
            Assert.Equal(2250.25m, Convert.ToDecimal(Db.Scalar("select dec_local_sum from supplierinvoice where id = @p0", id)));
        }
    }
}

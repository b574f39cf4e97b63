/*
 * Checks that one batch holding two supplier invoices with the same document number and company is
 * stored as a single imported_supplierinvoice row. The row holds the values of the entry that
 * comes later in the batch. A random company id keeps the count free of other runs' rows.
 */
using System;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ImportedSupplierInvoice;
using ZalsaLio.Infrastructure.ImportedSupplierInvoice;

namespace ZalsaLio.Infrastructure.Tests
{
    public class ImportedSupplierInvoiceRepositoryTests
    {
        class SupplierInvoice : IImportedSupplierInvoiceAdapter
        {
            public string Project { get; set; }
            public int DocumentNo { get; set; }
            public DateTime InvoiceDate { get; set; }
            public string SupplierInvoiceNo { get; set; }
            public string SupplierName { get; set; }
            public decimal Sum { get; set; }
            public decimal InvoiceTotal { get; set; }
            public string InvoiceType { get; set; }
            public int CompanyId { get; set; }
        }

        [Fact]
        public void TwoInvoicesOfOneKeyInABatchMakeOneRow()
        {
            // The company id is the only key the asserts filter on, so it has to be unique per
            // run.
            var company = Db.Random.Next(1000000, int.MaxValue);
            var options = new SystemOptions { DatabaseConnectionString = Db.Dsn };
            // NullLogger discards all log output, so the test needs no logging setup.
            var repo = new ImportedSupplierInvoiceRepository(options, new ProjectSegmentsParser(null, options), NullLogger<ImportedSupplierInvoiceRepository>.Instance);

            // Both entries share DocumentNo 5 and the company but differ in date, supplier name
            // and sums, so the asserts can tell which one was stored.
            repo.Import(new[]
            {
                new SupplierInvoice { DocumentNo = 5, CompanyId = company, InvoiceDate = new DateTime(2024, 3, 5), SupplierName = "First", Sum = 10m, InvoiceTotal = 10m },
                new SupplierInvoice { DocumentNo = 5, CompanyId = company, InvoiceDate = new DateTime(2024, 3, 6), SupplierName = "Second", Sum = 20m, InvoiceTotal = 20m },
            });

            Assert.Equal(1, Db.Scalar("select count(*) from imported_supplierinvoice where int_company = @p0", company));
            // "Second" is expected, so the later entry in the batch decides the stored values.
            Assert.Equal("Second", Db.Scalar("select str_suppliername from imported_supplierinvoice where int_company = @p0", company));
        }
    }
}

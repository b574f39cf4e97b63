/*
 * Unit tests for the Fortnox sync extension's invoice accrual handling and its helpers, plus one
 * database test. Head and Rows are XML fragments with no root element, joined into post data.
 * Accrual passes that post data to InvoiceAccrualSyncExtension.HandleInvoiceAccrual with a null
 * logger. The header and row tests break one field at a time with string Replace and check the
 * thrown message. Other tests cover FormatComments, SupplierInvoiceAccrual.ToLocal and
 * SupplierInvoice.LocalCurrencyRate. The last test reads company rows from the SQL Server named by
 * MELRORO_TEST_SQL.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities;
using ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export;
using ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.InvoiceAccrual;

namespace ZalsaLio.ExternalSync.Fortnox.SyncExtension.Tests
{
    public class FortnoxSyncExtensionTests
    {
        /// <summary>
        /// The header gives a total of 1200, an accrual over all of 2026 and an interval of 3. The
        /// first test expects that interval to come back as "Quarterly".
        /// </summary>
        const string Head = "<invoicenumber>1001</invoicenumber><str_project>P1</str_project><str_accrual_account>2970</str_accrual_account>" +
            "<str_income_account>3010</str_income_account><included_total_excl_vat>1200</included_total_excl_vat>" +
            "<time_accrual_start>2026-01-01</time_accrual_start><time_accrual_end>2026-12-31</time_accrual_end><int_accrual_interval>3</int_accrual_interval>";
        /// <summary>
        /// Three rows: a blank project with 800, project P1 with "400,0" written with a decimal
        /// comma, and project P2 with a zero amount on account 3011.
        /// </summary>
        const string Rows = "<row><str_project></str_project><str_profitcentre>CC</str_profitcentre><dec_pricesum>800</dec_pricesum><str_income_account>3010</str_income_account></row>" +
            "<row><str_project>P1</str_project><str_profitcentre>CC</str_profitcentre><dec_pricesum>400,0</dec_pricesum><str_income_account>3010</str_income_account></row>" +
            "<row><str_project>P2</str_project><str_profitcentre></str_profitcentre><dec_pricesum>0</dec_pricesum><str_income_account>3011</str_income_account></row>";

        static InvoiceAccrual Accrual(string postData) => new InvoiceAccrualSyncExtension(postData, NullLogger.Instance).HandleInvoiceAccrual();

        [Fact]
        public void HandleInvoiceAccrualBuildsQuarterlyAccrualWithDebitRowFirst()
        {
            // The expected 300 on the debit and the credit is a quarter of the 1200 total,
            // matching the four quarters between the start and end dates.
            var accrual = Accrual(Head + Rows);
            Assert.Equal(1001, accrual.InvoiceNumber);
            Assert.Equal("Periodisering av kundfaktura 1001", accrual.Description);
            Assert.Equal(("2026-01-01", "2026-12-31", "Quarterly"), (accrual.StartDate, accrual.EndDate, accrual.Period));
            Assert.Equal((1200m, 2970, 3010), (accrual.Total, accrual.AccrualAccount, accrual.RevenueAccount));
            // The blank row project falls back to P1, so both rows add to one credit; the zero row is skipped.
            Assert.Equal(2, accrual.InvoiceAccrualRows.Count);
            var debit = accrual.InvoiceAccrualRows[0];
            var credit = accrual.InvoiceAccrualRows[1];
            Assert.Equal((300m, 0m, 2970), (debit.Debit, debit.Credit, debit.Account));
            Assert.Equal((0m, 300m, 3010, "P1", "CC"), (credit.Debit, credit.Credit, credit.Account, credit.Project, credit.CostCenter));
        }

        /// <summary>
        /// Each case swaps one substring of Head. The second case moves the end date to 2025-12-31,
        /// before the start. The third deletes the accrual account element. Intervals 0 and 5 are
        /// both refused while 3 is accepted.
        /// </summary>
        [Theory]
        [InlineData("<invoicenumber>1001</invoicenumber>", "<invoicenumber>0</invoicenumber>", "Invalid invoicenumber")]
        [InlineData("2026-12-31", "2025-12-31", "does not give a valid date interval")]
        [InlineData("<str_accrual_account>2970</str_accrual_account>", "", "Account and revenue account could not be set")]
        [InlineData("<int_accrual_interval>3</int_accrual_interval>", "<int_accrual_interval>0</int_accrual_interval>", "Interval is not a valid")]
        [InlineData("<int_accrual_interval>3</int_accrual_interval>", "<int_accrual_interval>5</int_accrual_interval>", "Interval is not a valid")]
        public void HandleInvoiceAccrualRejectsInvalidHeader(string field, string replacement, string message)
        {
            // Assert.Throws requires exactly Exception, not a subclass, so the handler must throw
            // the base type.
            var ex = Assert.Throws<Exception>(() => Accrual(Head.Replace(field, replacement) + Rows));
            Assert.Contains(message, ex.Message);
        }

        [Fact]
        public void HandleInvoiceAccrualRejectsMissingRowsAndBadAmounts()
        {
            // Head alone has no row elements.
            Assert.Contains("No rows found", Assert.Throws<Exception>(() => Accrual(Head)).Message);
            // Turning 800 into -800 must fail with this exact message.
            Assert.Equal("Invalid format of row dec_pricesum", Assert.Throws<Exception>(() => Accrual(Head + Rows.Replace("800", "-800"))).Message);
            // An unclosed row element makes the input unparseable.
            Assert.Equal("Invalid postdata", Assert.Throws<Exception>(() => Accrual(Head + "<row>")).Message);
        }

        [Fact]
        public void FormatCommentsJoinsBlocksAndReplacesEllipsis()
        {
            // The first comment ends in the single ellipsis character, which is expected back as
            // three dots.
            var doc = XElement.Parse("<d><comment><str_salesman>Anna</str_salesman><time_date>2026-01-02</time_date><str_comment>Klart…</str_comment></comment>" +
                "<comment><str_salesman>Bo</str_salesman><time_date>2026-01-03</time_date><str_comment>Ok</str_comment></comment></d>");
            var nl = Environment.NewLine;
            // Each block is "salesman - date", a blank line, then the comment text. Blocks are
            // separated by a blank line built from Environment.NewLine.
            Assert.Equal($"Anna - 2026-01-02{nl}{nl}Klart...{nl}{nl}Bo - 2026-01-03{nl}{nl}Ok", doc.FormatComments());
            // With no comment elements the result is null, not an empty string.
            Assert.Null(XElement.Parse("<d/>").FormatComments());
        }

        [Fact]
        public void ToLocalConvertsDebitsCreditAndTotal()
        {
            var accrual = new SupplierInvoiceAccrual { SupplierInvoiceAccrualRows = { new SupplierInvoiceAccrualRow(), new SupplierInvoiceAccrualRow(), new SupplierInvoiceAccrualRow() } };
            // The expected values fit amount times rate divided by the second number. 1000×10.5/12
            // gives 875, and 12.345×10.5/1 gives 129.6225, rounded to 129.62. The credit 1004.62
            // is their sum, and the total 10629.62 is 1000×10.5 plus 129.62.
            accrual.ToLocal(new List<SupplierInvoiceAccrualAmount> { new SupplierInvoiceAccrualAmount(1000m, 12), new SupplierInvoiceAccrualAmount(12.345m, 1) }, 10.5m);
            var rows = accrual.SupplierInvoiceAccrualRows;
            // Debits are strings with a dot decimal, and the third row, the credit row, has no
            // debit.
            Assert.Equal(new[] { "875", "129.62", null }, rows.Select(r => r.Debit));
            Assert.Equal("1004.62", rows[2].Credit);
            Assert.Equal(10629.62m, decimal.Parse(accrual.Total, System.Globalization.CultureInfo.InvariantCulture));
            // Rows must be one debit per amount plus one credit.
            Assert.Throws<ArgumentException>(() => accrual.ToLocal(new List<SupplierInvoiceAccrualAmount> { new SupplierInvoiceAccrualAmount(1m, 1) }, 1m));
        }

        /// <summary>
        /// Expected rate is rate divided by unit. "105,5"/100 gives 1.055, so a decimal comma is
        /// accepted. Spaces are trimmed and an empty unit acts as 1. A thousands separator, a
        /// negative rate, a zero unit or an empty rate give null.
        /// </summary>
        [Theory]
        [InlineData("105,5", "100", "1.055")]
        [InlineData(" 10.5 ", "", "10.5")]
        [InlineData("1,000.5", "1", null)]
        [InlineData("-2", "1", null)]
        [InlineData("10", "0", null)]
        [InlineData("", "1", null)]
        public void LocalCurrencyRateIsRatePerUnit(string rate, string unit, string expected)
        {
            var result = new SupplierInvoice { CurrencyRate = rate, CurrencyUnit = unit }.LocalCurrencyRate();
            Assert.Equal(expected == null ? (decimal?)null : decimal.Parse(expected, System.Globalization.CultureInfo.InvariantCulture), result);
        }

        [Fact]
        public void GetCompanyPreInvoiceIncomeAccountsSplitsAndTrims()
        {
            // Without the variable the test fails instead of being skipped.
            var dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL") ?? throw new Exception("MELRORO_TEST_SQL is not set");
            using (var conn = new SqlConnection(dsn))
            {
                conn.Open();
                // Inserts a real company row and reads its id back through the output clause. The
                // row is not removed afterwards.
                var insert = new SqlCommand("insert into company (str_name, str_preinvoice_incomeaccounts) output inserted.id values (@name, @accounts)", conn);
                insert.Parameters.AddWithValue("@name", "h043 " + Guid.NewGuid());
                // The blank middle item and the spaces around values are expected to be dropped.
                insert.Parameters.AddWithValue("@accounts", " 3010, ,3011 ");
                var id = Convert.ToInt32(insert.ExecuteScalar());
                Assert.Equal(new[] { "3010", "3011" }, new ExternalSyncConfig { Company = id }.GetCompanyPreInvoiceIncomeAccounts(conn));
                // A config with no Company set yields an empty list.
                Assert.Empty(new ExternalSyncConfig().GetCompanyPreInvoiceIncomeAccounts(conn));
            }
        }
    }
}

/*
 * Checks how System.Text.Json reads JSpecAllowanceCharge amounts. An amount given as an object
 * with a string value, or as a bare dot-decimal string under a comma-decimal culture, both read as
 * 12.50. An empty string for the base amount reads as null.
 */
using System.Globalization;
using System.Text.Json;
using System.Threading;
using Xunit;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels;

namespace ZalsaLio.Infrastructure.Tests
{
    public class JSpecConverterTests
    {
        [Fact]
        public void ADotDecimalAmountInAValueObjectKeepsItsValue()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            // The thread culture is swapped for the test and restored in finally, so later tests
            // on the same thread see their usual culture.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            try
            {
                var charge = JsonSerializer.Deserialize<JSpecAllowanceCharge>("{\"amount\":{\"value\":\"12.50\"}}");

                Assert.Equal(12.50m, charge.Amount);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void ADotDecimalAmountTextOnACommaDecimalCultureKeepsItsValueAndEmptyTextIsNull()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            // sv-SE uses a comma as decimal separator, so a culture-dependent parse of "12.50"
            // would not yield 12.50; the assert shows the amount does not depend on the culture.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("sv-SE");
            try
            {
                var charge = JsonSerializer.Deserialize<JSpecAllowanceCharge>("{\"amount\":\"12.50\",\"base_amount\":\"\"}");

                Assert.Equal(12.50m, charge.Amount);
                Assert.Null(charge.BaseAmount);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}

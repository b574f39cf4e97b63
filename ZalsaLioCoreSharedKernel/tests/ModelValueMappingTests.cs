/*
 * Checks that the decimal mapping factory reads "12.5" as 12.5 under sv-SE, whose own format would
 * read a comma. The thread's culture is restored in finally, so later tests on the same thread are
 * not affected.
 */
using System.Globalization;
using System.Threading;
using Xunit;
using ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

namespace ZalsaLio.Core.SharedKernel.Tests
{
    public class ModelValueMappingTests
    {
        [Fact]
        public void MappedDecimalTextReadsTheSameUnderSwedishCulture()
        {
            // The workers run their threads under sv-SE, whose decimal separator is a comma.
            var before = Thread.CurrentThread.CurrentCulture;
            // Passing false uses the culture's built-in settings, not any user overrides on the
            // machine.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("sv-SE", false);
            try
            {
                Assert.Equal(12.5m, new DecimalModelValueMappingFieldFactory().Create<decimal>("12.5").GetValueOrDefault(0m));
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = before;
            }
        }
    }
}

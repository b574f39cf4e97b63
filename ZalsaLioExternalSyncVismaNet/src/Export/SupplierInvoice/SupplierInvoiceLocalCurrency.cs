using System;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public static class SupplierInvoiceLocalCurrency
    {
        public const string SourceExchangeRate = "exchangeRate";
        public const string SourceInverseExchangeRate = "1 / exchangeRate";
        public const string SourceDetailTotals = "detailTotal / detailTotalInCurrency";
        public const string SourceLineSums = "sum |cost| / sum |costInCurrency|";
        public const string SourceNone = "no rate";

        /// <summary>
        /// <para>
        /// Works out the local currency rate of a returned supplier invoice, together with
        /// a text telling where the rate came from.
        /// </para>
        /// <para>
        /// The exchange rate (or its inverse) is chosen when exchangeRate * total in currency
        /// equals the local total within a tolerance proportional to the number of rows;
        /// otherwise the ratio of the local total to the total in currency is used. When the
        /// header totals are zero, the line sums are used instead.
        /// </para>
        /// </summary>
        public static (decimal? rate, string source) LocalCurrencyRate(this ApiClient.Import.SupplierInvoice invoice, int sentLines = 0)
        {
            if (invoice == null)
            {
                return (null, SourceNone);
            }

            // ExchangeRate is tried as returned first, then its reciprocal.
            var inverseRate = invoice.ExchangeRate;
            var lines = invoice.InvoiceLines ?? Array.Empty<ApiClient.Import.SupplierInvoiceLine>();
            // Absolute values are compared, so debit adjustments with negated amounts match the
            // same way.
            var localTotal = Math.Abs(invoice.DetailTotal);
            var invoiceTotal = Math.Abs(invoice.DetailTotalInCurrency);
            var source = SourceDetailTotals;

            // A zero total in currency falls back to the line sums. Null lines count as zero.
            if (invoiceTotal == 0)
            {
                localTotal = 0;
                invoiceTotal = 0;

                foreach (var line in lines)
                {
                    localTotal += line == null ? 0 : Math.Abs(line.Cost);
                    invoiceTotal += line == null ? 0 : Math.Abs(line.CostInCurrency);
                }

                source = SourceLineSums;
            }

            // Tolerance per row.
            const decimal epsilon = 0.01m;

            decimal Difference(decimal rate)
            {
                return Math.Abs(rate * invoiceTotal - localTotal);
            }

            // With nothing to check against, a positive exchange rate is returned unverified.
            if (invoiceTotal == 0)
            {
                return inverseRate > 0
                    ? (Math.Round(inverseRate, 10), SourceExchangeRate)
                    : (null, SourceNone);
            }

            // Example: 40 returned lines and 45 sent gives a tolerance of 0.45. No lines gives
            // 0.01.
            var tolerance = epsilon * Math.Max(1, Math.Max(lines.Length, sentLines));

            if (inverseRate > 0)
            {
                var rate = 1m / inverseRate;
                var fromInverse = Difference(inverseRate);
                var fromRate = Difference(rate);

                // The exchange rate is checked as-is first, then its reciprocal.
                if (fromInverse <= tolerance && fromInverse <= fromRate)
                {
                    return (Math.Round(inverseRate, 10), SourceExchangeRate);
                }

                if (fromRate <= tolerance)
                {
                    return (Math.Round(rate, 10), SourceInverseExchangeRate);
                }
            }

            // A zero local total gives no rate rather than a rate of 0.
            if (localTotal == 0)
            {
                return (null, SourceNone);
            }

            // Example: local 1050 over 100 in currency gives 10.5, rounded to 10 decimals.
            return (Math.Round(localTotal / invoiceTotal, 10), source);
        }
    }
}

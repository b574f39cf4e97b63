using System;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
{
    /// <summary>
    /// Derives the local-currency rate of a supplier invoice from the export result,
    /// so it can be stored on the supplier invoice (setSupplierinvoiceLocalSum).
    /// 
    /// A positive CurrencyRate is used as it is; otherwise the rate is derived from
    /// the remaining amounts in local and invoice currency.
    /// </summary>
    public static class SupplierInvoiceLocalCurrency
    {
        // The rate to give to setSupplierinvoiceLocalSum.
        public static decimal? LocalCurrencyRate(this VismaEEkonomiApi.Models.Export.SupplierInvoiceExportResult reply)
        {
            // A reported positive rate wins, rounded to 10 decimals.
            if (reply is { CurrencyRate: > 0 })
                return Math.Round(reply.CurrencyRate!.Value, 10);

            var amount = Math.Abs(reply?.RemainingAmount ?? 0);          // local amount
            var foreignAmount = Math.Abs(reply?.RemainingAmountInvoiceCurrency ?? 0); // foreign amount

            if (amount == 0 || foreignAmount == 0) // no rate can be derived
                return null;

            // Otherwise the rate is the local over the foreign remaining amount, with signs
            // ignored. For example, 1050 / 100 gives 10.5. A null reply gives null.
            return Math.Round(amount / foreignAmount, 10);
        }
    }
}

using ZalsaLio.Core.Types.__SupplierInvoice;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoices
{
	// The invoice-level local-currency rate: the invoice CurrencyRate when the export carries one, otherwise the
	// rate derived from the remaining amounts (SupplierInvoiceLocalCurrencyRate).
	public static class ImportSupplierInvoiceLocalCurrency
	{
		/// <summary>
		/// A missing remaining amount counts as 0 in the derived rate. A null invoice gives null.
		/// </summary>
		public static decimal? LocalCurrencyRate(this VismaEEkonomiApi.Models.Import.SupplierInvoice? invoice) =>
			invoice == null
				? null
				: SupplierInvoiceLocalCurrencyRate.FromRateAndUnit(invoice.CurrencyRate, null) ??
				  SupplierInvoiceLocalCurrencyRate.FromAmounts(new[] { new SupplierInvoiceLocalCurrencyLine(invoice.RemainingAmount ?? 0m, invoice.RemainingAmountInvoiceCurrency ?? 0m) });
	}
}

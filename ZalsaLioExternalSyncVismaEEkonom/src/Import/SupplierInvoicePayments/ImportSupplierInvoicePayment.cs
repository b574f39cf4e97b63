/*
 * Imports supplier invoice payments from bank transaction vouchers. A resync first deletes the
 * company's stored payments, then every voucher is fetched again because FetchFrom is null. Each
 * voucher whose SourceId parses as a Guid is matched to a supplier invoice. Vouchers with no
 * invoice, or whose invoice has no voucher number, are skipped. A foreign currency invoice becomes
 * one payment that holds the net supplier debt clearing converted to the invoice currency. A local
 * currency invoice becomes one payment per row that is not a debt row. The currency settings are
 * read once per run.
 */
using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__SupplierInvoice;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoices;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoicePayments
{
    public class ImportSupplierInvoicePayment : BaseExternalSync
    {
        private readonly IVismaEEkonomiRepository _repository;
        private readonly IImportedSupplierInvoicePaymentService _service;
        private readonly IImportedSupplierInvoiceService _invoiceService;
        private readonly ImportSupplierInvoicePaymentConfig _config;
        private readonly ILogger _logger;

        public ImportSupplierInvoicePayment(IVismaEEkonomiRepository repository, IImportedSupplierInvoicePaymentService service, IImportedSupplierInvoiceService invoiceService, 
                                ImportSupplierInvoicePaymentConfig config, ILogger<ImportSupplierInvoicePayment> logger)
        {
            _repository = repository;
            _service = service;
            _invoiceService = invoiceService;
            _config = config;
            _logger = logger;
        }
        public override IExternalSyncResult Run()
        {
            // The delete comes before the fetch, so the full re-import on a resync starts from an
            // empty set of stored payments for this company.
            if (_config.Resync)
                _service.DeleteAll(_config.CompanyId);

            // Read once before the loop, so every voucher in the run uses the same currency
            // settings.
            var currencySettings = GetLocalCurrencySettings();
            var vouchers = _repository.GetBankTransactionVouchers(_config.FetchFrom);
            var executed = false;
            foreach (var voucher in vouchers)
            {
                // A SourceId that is not a Guid skips the voucher without a log entry.
                if (Guid.TryParse(voucher.SourceId, out var guid))
                {
                    var supplierInvoice = _repository.GetSupplierInvoiceWithIdOrDefault(guid);
                    if (supplierInvoice != null && !string.IsNullOrEmpty(supplierInvoice.VoucherNumber))
                    {
                        // The invoice's CurrencyCode alone picks the path. The voucher rows are
                        // not checked for currency.
                        if (currencySettings.IsForeign(supplierInvoice.CurrencyCode))
                        {
                            if (ImportForeignCurrencyPayment(voucher, supplierInvoice))
                                executed = true;
                        }
                        else
                        {
                            // The row number restarts at 1 for each voucher and counts only the
                            // rows that are not supplier debt rows. For example, rows on 1930,
                            // 2440 and 6570 become rows 1 and 2.
                            var row = 1;
                            foreach (var record in voucher.Rows.Where(x => !ImportSupplierInvoicePaymentCurrency.IsSupplierDebtRow(x)))
                            {
                                _service.Import(new ImportSupplierInvoicePaymentModel(voucher, record, row, _config, supplierInvoice));
                                // Executed is set for every row passed to Import, whatever that
                                // call does.
                                executed = true;
                                row += 1;
                            }
                        }
                    }
                }
            }

            return Completed(executed);
        }

        /// <summary>
        /// Imports a foreign currency invoice as a single payment row. It returns false without
        /// importing when the voucher has no supplier debt row or the invoice yields no rate. For
        /// example, debt rows that net 1050.00 in local currency at rate 10.5 import 100.00 as row
        /// 1.
        /// </summary>
        private bool ImportForeignCurrencyPayment(Voucher voucher, SupplierInvoice supplierInvoice)
        {
            // For a credit invoice the sign of the net clearing is flipped, so a debt row credited
            // 800 gives 800 in place of -800.
            var localDebtAmount = ImportSupplierInvoicePaymentCurrency.SupplierDebtAmount(voucher.Rows, supplierInvoice.IsCreditInvoice == true);
            if (localDebtAmount == null)
                return false;

            var rate = ImportSupplierInvoiceLocalCurrency.LocalCurrencyRate(supplierInvoice);
            if (rate == null)
            {
                // Logs the invoice's currency fields so that a skipped voucher can be traced. It
                // returns false, so the voucher alone sets nothing.
                _logger?.LogWarning("Spiris supplier invoice payment import: no rate for supplier invoice " +
                                    "{InvoiceId} (CurrencyCode: {CurrencyCode}, CurrencyRate: {CurrencyRate}, RemainingAmount: {RemainingAmount}, " +
                                    "RemainingAmountInvoiceCurrency: {RemainingAmountInvoiceCurrency}). The import skips voucher {VoucherNumber}.",
                                    supplierInvoice.Id, supplierInvoice.CurrencyCode, supplierInvoice.CurrencyRate, supplierInvoice.RemainingAmount,
                                    supplierInvoice.RemainingAmountInvoiceCurrency, voucher.NumberAndNumberSeries);
                return false;
            }

            // Throws ArgumentOutOfRangeException when the rate is 0 or less. The exception is not
            // caught here, so it ends the run.
            var amount = ImportSupplierInvoicePaymentCurrency.ToInvoiceCurrency(localDebtAmount.Value, rate.Value);
            _service.Import(new ImportSupplierInvoicePaymentModel(voucher, amount, 1, _config, supplierInvoice));
            return true;
        }

        /// <summary>
        /// Any exception, or a null result, from the invoice service falls back to
        /// SupplierInvoiceLocalCurrencySettings.Off after logging, so a failed lookup does not stop
        /// the import.
        /// </summary>
        private SupplierInvoiceLocalCurrencySettings GetLocalCurrencySettings()
        {
            try
            {
                return _invoiceService.GetLocalCurrencySettings() ?? SupplierInvoiceLocalCurrencySettings.Off;
            }
            catch (Exception e)
            {
                _logger?.LogError(e, "Spiris supplier invoice payment import: cannot read the currency of the company for company {CompanyId}. The import uses SEK.", _config.CompanyId);
                return SupplierInvoiceLocalCurrencySettings.Off;
            }
        }
    }
}

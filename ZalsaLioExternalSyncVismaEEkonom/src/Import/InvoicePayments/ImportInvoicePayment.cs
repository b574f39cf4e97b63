/*
 * Imports payment rows from bank-transaction vouchers into the company's imported invoice payment
 * store. Run can first clear the store, then fetches vouchers changed since the last sync. It
 * links each voucher to an invoice through its SourceId and imports one payment for each kept
 * voucher row.
 */
using System;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.InvoicePayments;

public class ImportInvoicePayment : BaseExternalSync
{
    private readonly IVismaEEkonomiRepository _repository;
    private readonly IImportedInvoicePaymentService _service;
    private readonly ImportInvoicePaymentConfig _config;

    public ImportInvoicePayment(IVismaEEkonomiRepository repository, IImportedInvoicePaymentService service,
        ImportInvoicePaymentConfig config)
    {
        _repository = repository;
        _service = service;
        _config = config;
    }

    public override IExternalSyncResult Run()
    {
        // On resync every stored payment of the company is deleted first, and FetchFrom is null,
        // so the fetch is not limited by the last sync time.
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var vouchers = _repository.GetBankTransactionVouchers(_config.FetchFrom);
        var changed = false;

        foreach (var voucher in vouchers)
        {
            // A voucher whose SourceId is not a GUID, or whose GUID matches no invoice, is skipped
            // without error.
            if (!Guid.TryParse(voucher.SourceId, out var invoiceId))
            {
                continue;
            }

            var invoice = _repository.GetInvoiceWithIdOrDefault(invoiceId);
            if (invoice == null)
            {
                continue;
            }

            // The row number counts only rows kept by the filter and restarts at 1 for each
            // voucher. With accounts 1510, 3010 and 2610, the 1510 row is dropped, 3010 gets row 1
            // and 2610 gets row 2.
            var row = 1;
            foreach (var voucherRow in voucher.Rows.Where(x => !x.AccountNumber.ToString().StartsWith("15")))
            {
                _service.Import(new ImportInvoicePaymentModel(voucher, voucherRow, row, _config, invoice));
                changed = true;
                row++;
            }
        }

        // changed stays false when no row was imported.
        return Completed(changed);
    }
}

/*
 * Imports supplier invoice payments: fetches every page of supplier invoices between the
 * configured start date and today, clears the company's imports on resync, then imports each
 * payment of each invoice with its row number.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.SupplierInvoicePayments;

public class ImportSupplierInvoicePaymentsIntegration : BaseExternalSync
{
    private readonly ImportSupplierInvoicePaymentsConfig _config;
    private readonly IBjornLundenApiClient _client;
    private readonly IImportedSupplierInvoicePaymentService _service;

    public ImportSupplierInvoicePaymentsIntegration(
        ImportSupplierInvoicePaymentsConfig config,
        IBjornLundenApiClient client,
        IImportedSupplierInvoicePaymentService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        var supplierInvoicesEndpoint = new Endpoint(_config.Url, "supplierinvoice/batch");
        // A null FetchFrom leaves startdate empty; the end date is today's local date.
        supplierInvoicesEndpoint.Querystring =
            $"sortorder=desc&startdate={_config.FetchFrom?.ToString("yyyy-MM-dd")}&enddate={DateTime.Now:yyyy-MM-dd}";
        
        var supplierInvoices = _client.ListWithPaging<SupplierInvoiceResponse>(supplierInvoicesEndpoint).Result.ToList();

        // Clearing runs after every page is fetched, so a fetch that fails keeps the company's
        // imported payments.
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        // Stays false unless at least one payment is imported, so an empty list or invoices
        // without payments report no changes; with no early return, a resync still clears the
        // company in that case.
        bool hasChanges = false;
        foreach (var supplierInvoice in supplierInvoices)
        {
            // Row numbers restart at 1 for each invoice: an invoice with three payments yields
            // rows 1, 2 and 3.
            for (int i = 0; i < supplierInvoice.AssociatedPayments.Count; i++)
            {
                var model = new ImportSupplierInvoicePaymentModel(supplierInvoice.AssociatedPayments[i].PaymentDate, supplierInvoice.AssociatedPayments[i].AmountInLocalCurrency, i+1, _config, supplierInvoice);
            
                _service.Import(model);
                hasChanges = true;   
            }
        }

        return Completed(hasChanges);
    }
}

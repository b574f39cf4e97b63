/*
 * Imports the payments of customer invoices fetched from the API for a date range that ends today.
 * Run first lists the invoices, then clears the company's earlier payments on a manual resync,
 * then sends one model per payment to the service. Payments are numbered from 1 within each
 * invoice.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.InvoicePayments
{
    public class ImportInvoicePaymentsIntegration : BaseExternalSync
    {
        private readonly ImportInvoicePaymentsConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedInvoicePaymentService _service;

        public ImportInvoicePaymentsIntegration(
            ImportInvoicePaymentsConfig config,
            IBjornLundenApiClient client,
            IImportedInvoicePaymentService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            var endpoint = new Endpoint(_config.Url, "customerinvoice");
            // The range runs from FetchFrom to the current local date, both formatted as
            // yyyy-MM-dd. A null FetchFrom leaves the start segment empty.
            endpoint.TopPath += $"/date/{_config.FetchFrom:yyyy-MM-dd}/{DateTime.Now:yyyy-MM-dd}";
            // Result blocks until the listing finishes. Because this comes before DeleteAll, a
            // failed fetch throws before anything is deleted.
            var list = _client.List<InvoiceResponse>(endpoint).Result.ToList();

            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            var atLeastOneChange = false;

            foreach (var customerInvoice in list)
            {
                for (var rowNum = 0; rowNum < customerInvoice.AssociatedCustomerPayments.Count; rowNum++)
                {
                    // Adding 1 to rowNum gives per-invoice row numbers, so an invoice with three
                    // payments yields rows 1, 2 and 3.
                    var model = new ImportInvoicePaymentModel(
                        customerInvoice.AssociatedCustomerPayments[rowNum].PaymentDate,
                        customerInvoice.AssociatedCustomerPayments[rowNum].AmountInLocalCurrency,
                        rowNum + 1, 
                        _config,
                        customerInvoice);

                    _service.Import(model);
                }
                // The flag is set for every listed invoice, including one with no payments, so any
                // non-empty list reports a change.
                atLeastOneChange = true;
            }

            return Completed(atLeastOneChange);
        }
    }
}

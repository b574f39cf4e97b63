/*
 * Imports vendor payments from the remote API into the supplier-invoice-payment store. Run clears
 * the company's stored payments on resync and lists the payments modified after FetchFrom in UTC.
 * It then hands each payment to the service through a model and reports whether at least one was
 * imported.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoicePayments
{
    public class ImportSupplierInvoicePayments : BaseExternalSync
    {
        private readonly ImportSupplierInvoicePaymentsConfig _config;
        private readonly IBusinessCentralApiClient _client;
        private readonly IImportedSupplierInvoicePaymentService _service;

        public ImportSupplierInvoicePayments(ImportSupplierInvoicePaymentsConfig config, IBusinessCentralApiClient client, IImportedSupplierInvoicePaymentService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }
            
            // Unlike the customer-invoice import, no day is subtracted, so the window starts
            // exactly at FetchFrom.
            var endpoint = new Endpoint(_config.Url, "vendorPayments")
            {
                OdataFilter = new ODataFilter<SupplierInvoicePayment>(
                        DateGreaterThan<SupplierInvoicePayment>.
                            Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime()))
                    .Build()
            };
            
            var invoicePayments = _client.List<SupplierInvoicePayment>(endpoint);

            var hasImported = false;
            // .Result blocks on the listing, and any failure propagates out of Run with nothing
            // imported, although a resync deletion has already happened.
            foreach (var supInvPayment in invoicePayments.Result)
            {
                _service.Import(new ImportSupplierInvoicePaymentsModel(_config, supInvPayment));
                hasImported = true;
            }

            return Completed(hasImported);
        }
    }
}

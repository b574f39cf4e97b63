/*
 * Runs a Business Central customer-payment import into the company's imported invoice payments. On
 * a resync it first deletes all stored payments for the company. It then lists the
 * customerPayments endpoint, filtered on systemModifiedAt against FetchFrom in UTC, and imports
 * each payment as an ImportInvoicePaymentsModel. Completed receives true only when at least one
 * payment was passed to the service.
 */
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.InvoicePayments
{
    public class ImportInvoicePayments : BaseExternalSync
    {
        private readonly ImportInvoicePaymentsConfig _config;
        private readonly IBusinessCentralApiClient _client;
        private readonly IImportedInvoicePaymentService _service;

        public ImportInvoicePayments(
            ImportInvoicePaymentsConfig config,
            IBusinessCentralApiClient client,
            IImportedInvoicePaymentService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            // Deletion happens before the fetch. If the list then comes back empty, the company
            // has no stored payments and the run reports false.
            if (_config.Resync)
                _service.DeleteAll(_config.CompanyId);

            const string path = "customerPayments";
            var url = new Endpoint(_config.Url, path)
            {
                OdataFilter = new ODataFilter<CustomerPayment>(DateGreaterThan<CustomerPayment>.Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime())).Build()
            };

            var imports = _client.List<CustomerPayment>(url).Result;

            var hasResult = false;
            foreach (var customerPayment in imports)
            {
                _service.Import(new ImportInvoicePaymentsModel(_config, customerPayment));
                hasResult = true;
            }

            return Completed(hasResult);
        }
    }
}

/*
 * Imports customer payments from the Visma.net v1/customerPayment endpoint as one imported record
 * per payment line, not per payment. On resync the company's imported payments are deleted first.
 * Then every line of every listed payment is wrapped, together with its parent payment, in an
 * ImportCustomerInvoicePaymentsModel and imported.
 */
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoicePayments
{
    public class ImportCustomerInvoicePayments : BaseExternalSync
    {
        private readonly ImportCustomerInvoicePaymentsConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly IImportedInvoicePaymentService _service;

        public ImportCustomerInvoicePayments(ImportCustomerInvoicePaymentsConfig config, IVismaNetApiClient client, IImportedInvoicePaymentService service)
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

            var endpoint = new Endpoint(_config.Url, "v1/customerPayment")
            {
                LastModified = _config.FetchFrom
            };

            var response = _client.List<CustomerInvoicePayment>(endpoint);

            // Set only when a line is imported, so a response whose payments all have empty line
            // lists reports false.
            var complete = false;
            foreach (var customerInvoicePayment in response.Result)
            { 
                // paymentLines is iterated directly, so each listed payment must carry a non-null
                // line collection.
                foreach(var customerInvoicePaymentLine in customerInvoicePayment.paymentLines)
                {
                    _service.Import(new ImportCustomerInvoicePaymentsModel(_config, customerInvoicePayment, customerInvoicePaymentLine));

                    complete = true;
                }
            }

            return Completed(complete);
        }
    }
}

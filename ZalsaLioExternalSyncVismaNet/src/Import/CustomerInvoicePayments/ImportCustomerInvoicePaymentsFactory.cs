/*
 * Builds the customer payment import. AppliesTo matches configs of type
 * ImportVismaNetCustomerInvoicePayments. Create wraps the config, builds a VismaNetApiClient
 * authenticated from it, and returns an ImportCustomerInvoicePayments sharing the injected payment
 * service.
 */
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoicePayments
{
    public class ImportCustomerInvoicePaymentsFactory : IExternalSyncFactory
    {
        private readonly IImportedInvoicePaymentService _service;

        public ImportCustomerInvoicePaymentsFactory(IImportedInvoicePaymentService service)
        {
            _service = service;
        }
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetCustomerInvoicePayments;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // A fresh config and client per job keep each run's company and credentials apart,
            // while the service instance is shared across jobs.
            var config = new ImportCustomerInvoicePaymentsConfig(syncConfig);

            var client = new VismaNetApiClient(config);

            return new ImportCustomerInvoicePayments(config, client, _service);
        }
    }
}

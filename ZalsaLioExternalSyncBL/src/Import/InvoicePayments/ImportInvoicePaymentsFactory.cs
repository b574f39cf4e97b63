/*
 * Builds the invoice payment import for sync configurations whose ResourceType is
 * ImportInvoicePayments, which is what AppliesTo tests. Create wraps the configuration and builds
 * a new API client from it. It passes both to the integration along with the injected payment
 * service, which every integration created here shares.
 */
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.InvoicePayments
{
    public class ImportInvoicePaymentsFactory : IExternalSyncFactory
    {
        private readonly IImportedInvoicePaymentService _service;

        public ImportInvoicePaymentsFactory(IImportedInvoicePaymentService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int) ExternalSyncResourceType.ImportInvoicePayments;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportInvoicePaymentsConfig(syncConfig);
            var client = new BjornLundenApiClient(config);

            return new ImportInvoicePaymentsIntegration(config, client, _service);
        }
    }
}

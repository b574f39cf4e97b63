/*
 * Chosen when a sync config's ResourceType equals the Business Central customer-payments import
 * type. Create builds a payments config and an API client from that same config. It returns an
 * invoice-payment import that uses the single injected payment service, shared by every import
 * this factory creates.
 */
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.InvoicePayments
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
            return externalSyncConfig.ResourceType is (int)ExternalSyncType.ImportBusinessCentralCustomerPayments;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportInvoicePaymentsConfig(syncConfig);
            var apiClient = new BusinessCentralApiClient(config);
            return new ImportInvoicePayments(config, apiClient, _service);
        }
    }
}

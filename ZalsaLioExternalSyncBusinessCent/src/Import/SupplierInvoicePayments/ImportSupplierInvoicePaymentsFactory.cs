/*
 * Creates payment import jobs for configs of the matching resource type, building a fresh config
 * wrapper and API client for each job while sharing the injected payment service.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoicePayments
{
    public class ImportSupplierInvoicePaymentsFactory : IExternalSyncFactory
    {
        private readonly IImportedSupplierInvoicePaymentService _service;

        public ImportSupplierInvoicePaymentsFactory(IImportedSupplierInvoicePaymentService service)
        {
            _service = service;
        }
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // The stored integer ResourceType is compared with the enum value, and any other type
            // returns false.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBusinessCentralSupplierInvoicePayments;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportSupplierInvoicePaymentsConfig(syncConfig);
            var client = new BusinessCentralApiClient(config);
            
            return new ImportSupplierInvoicePayments(config, client, _service);
        }
    }
}

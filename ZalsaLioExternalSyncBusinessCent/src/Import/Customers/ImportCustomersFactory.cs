/*
 * Chosen when a sync config's ResourceType equals the Business Central customers import type.
 * Create builds the customer config, then an API client from that same config. It returns an
 * import that uses the single injected customer service, shared across every import this factory
 * creates.
 */
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Customers
{
    public class ImportCustomersFactory : IExternalSyncFactory
    {
        private readonly IImportedCustomerService _service;

        public ImportCustomersFactory(IImportedCustomerService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType is (int)ExternalSyncType.ImportBusinessCentralCustomers;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCustomersConfig(syncConfig);
            var apiClient = new BusinessCentralApiClient(config);
            return new ImportCustomers(config, apiClient, _service);
        }
    }
}

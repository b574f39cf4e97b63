/*
 * Picks the customers-import sync for a config and builds it: the config is wrapped once, and that
 * same instance authenticates the API client and drives the integration.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Customers
{
    public class ImportCustomersFactory : IExternalSyncFactory
    {
        private readonly IImportedCustomerService _service;

        /// <summary>
        /// The injected service is shared by every integration this factory creates.
        /// </summary>
        public ImportCustomersFactory(IImportedCustomerService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Matched only by resource type; no other field of the config is checked.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBjornLundenCustomers;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCustomersConfig(syncConfig);
            var client = new BjornLundenApiClient(config);

            return new ImportCustomersIntegration(config, client, _service);
        }
    }
}

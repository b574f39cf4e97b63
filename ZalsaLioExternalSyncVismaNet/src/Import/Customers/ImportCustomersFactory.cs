/*
 * Selects and builds the customer import job. AppliesTo matches configs whose resource type is the
 * customer import type. Create wraps the raw config once and hands that same object to the API
 * client for authentication and to the job for its settings, together with the injected customer
 * service.
 */
namespace ZalsaLio.ExternalSync.VismaNet.Import.Customers;

using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

public class ImportCustomersFactory : IExternalSyncFactory
{
    private readonly IImportedCustomerService _service;

    public ImportCustomersFactory(IImportedCustomerService service) => _service = service;

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetCustomers;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportCustomersConfig(syncConfig);

        var client = new VismaNetApiClient(config);

        return new ImportCustomers(
            config,
            client,
            _service
        );
    }
}

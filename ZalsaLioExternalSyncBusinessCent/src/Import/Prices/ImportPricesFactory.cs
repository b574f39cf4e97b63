/*
 * Matches sync configs for the Business Central price import and builds one ImportPrices job per
 * config. AppliesTo compares the resource type, and Create wraps the raw config in
 * ImportPricesConfig and hands it, a client made from it and the shared price service to the job.
 */
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Prices;

/// <summary>
/// Creates price import jobs for sync configs with resource type 344.
/// </summary>
public class ImportPricesFactory : IExternalSyncFactory
{
    private readonly IImportedPriceService _service;

    public ImportPricesFactory(IImportedPriceService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        var resourceType = externalSyncConfig.ResourceType;

        // A null resource type never matches.
        return resourceType.HasValue && resourceType.GetValueOrDefault() == (int)ExternalSyncType.ImportBusinessCentralPrices;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportPricesConfig(syncConfig);
        // The client takes the job's own config, so each job talks to the Url and credentials of
        // its own sync row.
        var client = new BusinessCentralApiClient(config);
        return new ImportPrices(config, client, _service);
    }
}

/*
 * Turns a sync configuration of the V2 price type into a ready ImportPrices job. It wires a token
 * manager and API repository built from that configuration together with the shared price service
 * and token repository.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Prices;

public class ImportPricesFactory : IExternalSyncFactory
{
    private readonly IImportedPriceService _service;
    private readonly ITokenRepository _repository;

    public ImportPricesFactory(IImportedPriceService service, ITokenRepository repository)
    {
        _service = service;
        _repository = repository;
    }
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportPricesConfig(syncConfig);
        // Reading CompanyId here makes a configuration without a company fail inside Create,
        // before any job runs.
        var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _repository);
        var apiRepository = new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);

        return new ImportPrices(apiRepository, _service, config);
    }
    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaeEkonomiV2Price;
}

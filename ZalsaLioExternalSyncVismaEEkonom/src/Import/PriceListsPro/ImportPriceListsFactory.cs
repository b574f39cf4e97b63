/*
 * Builds the Pro price list import for configs whose resource type is the Pro price list type.
 * Create reads endpoints and credentials from the config and sets up a token manager backed by the
 * injected token repository. It then passes a Visma repository built on that manager to the
 * runner.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PriceListsPro;

public class ImportPriceListsFactory : IExternalSyncFactory
{
    private readonly IImportedPriceListService _service;
    private readonly ITokenRepository _repository;

    public ImportPriceListsFactory(IImportedPriceListService service, ITokenRepository repository)
    {
        _service = service;
        _repository = repository;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportPriceListsConfig(syncConfig);

        // The ! operators only silence nullable warnings, so a missing parameter is passed on as
        // null. CompanyId is read here, so a config without a company throws as soon as Create
        // runs.
        var tokenManager = new TokenManager(config.IdentityBaseUrl!, config.CompanyId, _repository, "");

        var repository = new VismaEEkonomiRepository(config.BaseUrl!, tokenManager, config.ClientId!,
            config.ClientSecret!);

        return new ImportPriceLists(repository, _service, config);
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaEEkonomiProPriceList;
    }
}

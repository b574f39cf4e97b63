/*
 * Selects and builds the item-reference import. AppliesTo matches ResourceType against
 * ImportBusinessCentralItemReferences. Create builds the config and a new API client from it on
 * each call, then passes both, with the injected alias service, to ImportItemReferences.
 */
using ZalsaLio.Core.Services.ImportedArticleAlias;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ItemReferences;

public class ImportItemReferencesFactory : IExternalSyncFactory
{
    private readonly IImportedArticleAliasService _service;

    public ImportItemReferencesFactory(IImportedArticleAliasService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) =>
        externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBusinessCentralItemReferences;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportItemReferencesConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportItemReferences(config, client, _service);
    }
}

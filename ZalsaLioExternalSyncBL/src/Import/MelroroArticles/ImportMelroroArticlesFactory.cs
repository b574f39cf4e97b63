/*
 * Claims sync configs whose resource type is article import and builds an integration for each,
 * creating a new config and API client per call while reusing the one injected article service.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.MelroroArticles;

public class ImportMelroroArticlesFactory : IExternalSyncFactory
{
    private readonly IMelroroArticleService _service;

    public ImportMelroroArticlesFactory(IMelroroArticleService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        // A config with no resource type never matches.
        return externalSyncConfig.ResourceType.HasValue
               && externalSyncConfig.ResourceType.GetValueOrDefault() == (int)ExternalSyncResourceType.ImportArticles;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        // The client and the integration share this config object.
        var config = new ImportMelroroArticlesConfig(syncConfig);
        var client = new BjornLundenApiClient(config);
        return new ImportMelroroArticlesIntegration(config, client, _service);
    }
}

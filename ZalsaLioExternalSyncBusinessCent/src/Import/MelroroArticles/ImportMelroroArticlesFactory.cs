/*
 * Selects and builds the article import job. AppliesTo matches on the sync config's ResourceType.
 * Create wraps the config, builds a Business Central client from it and passes along the shared
 * article service.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.MelroroArticles;

public class ImportMelroroArticlesFactory : IExternalSyncFactory
{
    private readonly IMelroroArticleService _service;

    public ImportMelroroArticlesFactory(IMelroroArticleService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBusinessCentralRekylArticle;
    }

    /// <summary>
    /// Create does not check ResourceType itself, and each call gets a new config and client.
    /// </summary>
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportMelroroArticlesConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportMelroroArticles(config, client, _service);
    }
}

/*
 * Builds the article import job for sync configs whose resource type equals
 * ImportVismaNetRekylArticles. Each Create call makes a fresh config wrapper and an API client
 * built from that wrapper. The article service held by the factory is shared by every job it
 * creates.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.MelroroArticles;

public class ImportMelroroArticlesFactory : IExternalSyncFactory
{
    private readonly IMelroroArticleService _service;

    public ImportMelroroArticlesFactory(IMelroroArticleService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetRekylArticles;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportMelroroArticlesConfig(syncConfig);
        var client = new VismaNetApiClient(config);

        return new ImportMelroroArticles(config, client, _service);
    }
}

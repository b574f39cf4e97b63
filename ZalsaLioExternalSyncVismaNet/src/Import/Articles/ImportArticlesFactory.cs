/*
 * Selects and builds the article import job. AppliesTo matches sync configs whose ResourceType
 * equals ImportVismaNetArticles. Create wraps the config, builds a VismaNetApiClient from it, and
 * returns an ImportArticles that uses the injected service.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Articles
{
    public class ImportArticlesFactory : IExternalSyncFactory
    {
        private readonly IImportedArticleService _service;

        public ImportArticlesFactory(IImportedArticleService service)
        {
            _service = service;
        }
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetArticles;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // The same wrapped config serves the client as its authentication configuration and
            // serves the job. Each Create makes a new config and client, while the service
            // instance is reused.
            var config = new ImportArticlesConfig(syncConfig);

            var client = new VismaNetApiClient(config);

            return new ImportArticles(config, client, _service);
        }
    }
}

/*
 * Plugs the wholesaler import into the external sync framework. It accepts configs whose resource
 * type is article supplier and builds an ImportCustomerWholesalers for them. The logger and
 * article service are injected once and shared by every import it creates, while the config
 * wrapper and the KlarPris client are new on each Create call.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.KlarPris.ApiClient;

namespace ZalsaLio.ExternalSync.KlarPris.Imports.CustomerWholesalers
{
    public class ImportCustomerWholesalersFactory : IExternalSyncFactory
    {
        private readonly ILogger<ImportCustomerWholesalers> _logger;
        private readonly IMelroroArticleService _articleService;

        public ImportCustomerWholesalersFactory(ILogger<ImportCustomerWholesalers> logger, IMelroroArticleService articleService)
        {
            _logger = logger;
            _articleService = articleService;
        }
        
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Only the resource type is checked, so any config of that type gets this import.
            return externalSyncConfig.ResourceType == TypeResource.ARTICLE_SUPPLIER;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportWholesalersConfig(syncConfig);
            return new ImportCustomerWholesalers(new KlarPrisApiClient(),_logger, config, _articleService);
        }
    }
}

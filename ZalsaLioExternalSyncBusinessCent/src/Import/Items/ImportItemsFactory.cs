/*
 * Chosen when a sync config's ResourceType equals the Business Central items import type. Create
 * builds an items config and an API client from that same config. It returns an item import that
 * uses the single injected article service, shared by every import this factory creates.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Items
{
    public class ImportItemsFactory : IExternalSyncFactory
    {
        private readonly IImportedArticleService _service;

        public ImportItemsFactory(IImportedArticleService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType is (int)ExternalSyncType.ImportBusinessCentralItems;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportItemsConfig(syncConfig);
            var apiClient = new BusinessCentralApiClient(config);
            return new ImportItems(config, apiClient, _service);
        }
    }
}

/*
 * Builds the profit center import for configurations whose ResourceType is ImportProfitCenters.
 * Create wraps the configuration in ImportProfitCentersConfig and builds a new API client from
 * that wrapped configuration. It passes both to ImportProfitCentersIntegration along with the
 * injected profit center service, which every integration created by this factory shares.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.ProfitCenters
{
    public class ImportProfitCentersFactory : IExternalSyncFactory
    {
        private readonly IImportedProfitCenterService _service;

        public ImportProfitCentersFactory(IImportedProfitCenterService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncResourceType.ImportProfitCenters;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportProfitCentersConfig(syncConfig);
            var client = new BjornLundenApiClient(config);

            return new ImportProfitCentersIntegration(config, client, _service);
        }
    }
}

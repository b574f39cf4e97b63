/*
 * Factory for a cost-bearer import. It reports that it applies to no sync configuration, and
 * Create builds the config, an API client and the integration.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.CostBearers
{
    public class ImportCostBearersFactory : IExternalSyncFactory
    {
        private readonly IImportedProfitCenterService _service;
        public ImportCostBearersFactory(
            IImportedProfitCenterService service)
        {
            _service = service;
        }

        //DISABLED
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return false;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCostBearersConfig(syncConfig);
            // The same config object serves both as the client's authentication configuration and
            // as the integration's settings.
            var client = new BjornLundenApiClient(config);

            return new ImportCostBearersIntegration(config, client, _service);
        }
    }
}

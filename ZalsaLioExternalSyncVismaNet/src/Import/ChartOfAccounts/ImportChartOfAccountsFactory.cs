/*
 * Registers the chart-of-accounts import. AppliesTo accepts configs whose ResourceType equals
 * ImportVismaNetChartOfAccount. Create builds the wrapped config, a VismaNetApiClient
 * authenticated from it, and an ImportChartOfAccounts with the shared account service.
 */
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ChartOfAccounts
{
    public class ImportChartOfAccountsFactory : IExternalSyncFactory
    {
        private readonly IImportedAccountService _service;

        public ImportChartOfAccountsFactory(IImportedAccountService service)
        {
            _service = service;
        }
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetChartOfAccount;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // A new config and client are made for every job, while _service is the one instance
            // given to the factory.
            var config = new ImportChartOfAccountsConfig(syncConfig);

            var client = new VismaNetApiClient(config);

            return new ImportChartOfAccounts(config, client, _service);
        }
    }
}

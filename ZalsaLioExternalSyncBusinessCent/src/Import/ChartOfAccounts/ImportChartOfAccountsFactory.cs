/*
 * Selects and builds the chart-of-accounts import. AppliesTo matches ResourceType against
 * ImportBusinessCentralChartOfAccounts. Create builds the config and a new API client from it on
 * each call, then passes both, with the injected account service, to ImportChartOfAccounts.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ChartOfAccounts;

public class ImportChartOfAccountsFactory : IExternalSyncFactory
{
    private readonly IImportedAccountService _service;

    public ImportChartOfAccountsFactory(IImportedAccountService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) =>
        externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBusinessCentralChartOfAccounts;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportChartOfAccountsConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportChartOfAccounts(config, client, _service);
    }
}

/*
 * Builds currency import jobs. AppliesTo matches configs whose ResourceType is the literal 375,
 * and Create wraps a new config and API client around the one service the factory holds.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
namespace ZalsaLio.ExternalSync.VismaNet.Import.Currencies;

public class ImportCurrenciesFactory : IExternalSyncFactory
{
    private readonly IImportedCurrencyService _service;

    public ImportCurrenciesFactory(IImportedCurrencyService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == 375;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportCurrenciesConfig(syncConfig);
        // The client is built from the job's own config, so each created job gets a separate
        // client tied to its own sync settings.
        var client = new VismaNetApiClient(config);

        return new ImportCurrencies(config, client, _service);
    }
}

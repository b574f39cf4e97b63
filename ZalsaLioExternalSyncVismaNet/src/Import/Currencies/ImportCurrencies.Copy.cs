/*
 * Pulls currencies from the remote API's v1/currency endpoint and passes each one, wrapped in an
 * ImportedCurrenciesModel, to the imported-currency service. Run can first wipe the company's
 * stored currencies, then fetches and imports, and finally reports whether anything was imported.
 */
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
namespace ZalsaLio.ExternalSync.VismaNet.Import.Currencies;

public class ImportCurrencies : BaseExternalSync
{
    private readonly ImportCurrenciesConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IImportedCurrencyService _service;

    public ImportCurrencies(ImportCurrenciesConfig config, IVismaNetApiClient client, IImportedCurrencyService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        // On a resync, every stored currency for the company is deleted before the fetch, so the
        // run rebuilds the set instead of adding to it.
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var endpoint = new Endpoint(_config.Url, "v1/currency") { LastModified = _config.FetchFrom };
        var wrappers = _client.List<Currency>(endpoint);

        // Stays false when the fetch returns no currencies, and that value is what Completed
        // receives.
        var atLeastOne = false;
        foreach (var currency in wrappers.Result)
        {
            _service.Import(new ImportedCurrenciesModel(_config, currency));
            atLeastOne = true;
        }
        
        return Completed(atLeastOne);
    }
}

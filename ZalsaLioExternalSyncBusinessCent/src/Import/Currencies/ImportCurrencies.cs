/*
 * Runs one Business Central currency import for a company. On a resync it first deletes every
 * stored currency for the company. It then lists the currencies endpoint, filtered on
 * systemModifiedAt against FetchFrom in UTC, and passes each record to the imported-currency
 * service. The API call is waited on synchronously through Result, and the run reports whether at
 * least one record was imported.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Currencies
{
    public class ImportCurrencies : BaseExternalSync
    {
        private readonly ImportCurrenciesConfig _config;
        private readonly IBusinessCentralApiClient _client;
        private readonly IImportedCurrencyService _service;

        public ImportCurrencies(ImportCurrenciesConfig config, IBusinessCentralApiClient client, IImportedCurrencyService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }
        public override IExternalSyncResult Run()
        {
            // Deletion runs before the fetch, so on a resync an empty result leaves the company
            // with no stored currencies.
            if (_config.Resync)
                _service.DeleteAll(_config.CompanyId);

            const string path = "currencies";
            var url = new Endpoint(_config.Url, path)
            {
                OdataFilter = new ODataFilter<Currency>(
                    DateGreaterThan<Currency>.Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime()))
                    .Build()
            };
            var exchangeRates = _client.List<Currency>(url).Result;

            var hasResult = false;
            foreach (var exchangeRate in exchangeRates)
            {
                _service.Import(new ImportedCurrenciesModel(exchangeRate, _config));
                hasResult = true;
            }

            return Completed(hasResult);
        }
    }
}

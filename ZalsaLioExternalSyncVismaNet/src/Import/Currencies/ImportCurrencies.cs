/*
 * Imports currencies from the Visma.net v1/currency endpoint into the imported-currency service,
 * deleting the company's currencies first on resync. Each listed currency is wrapped in an
 * ImportedCurrenciesModel and imported. Completed is told whether any currency was seen.
 */
using Newtonsoft.Json.Linq;
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Currencies
{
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
            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            // The last-modified filter from the config limits which currencies the endpoint
            // returns.
            var endpoint = new Endpoint(_config.Url, "v1/currency")
            {
                LastModified = _config.FetchFrom
            };

            var response = _client
                .List<Currency>(endpoint);

            // Stays false when the response lists no currency, and becomes true on the first
            // import.
            var hasCurrencies = false;
            foreach (var currency in response.Result)
            {
                _service.Import(new ImportedCurrenciesModel(_config, currency));
                hasCurrencies = true;
            }

            return Completed(hasCurrencies);
        }
    }
}

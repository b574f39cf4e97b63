using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL.Import.Currencies
{
    /// <summary>
    /// Fetches all Company's currencies from the API and imports them to imported currency.
    /// </summary>
    public class ImportCurrenciesIntegration : BaseExternalSync
    {
        private readonly ImportCurrenciesConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedCurrencyService _importService;

        public ImportCurrenciesIntegration(ImportCurrenciesConfig config, IBjornLundenApiClient client, IImportedCurrencyService importService)
        {
            _config = config;
            _client = client;
            _importService = importService;
        }

        public override IExternalSyncResult Run()
        {
            // .Result blocks until the request ends. A failed request surfaces as an
            // AggregateException and stops the run.
            var currenciesFromAdresses = _client.List<CurrencyResponse>(new Endpoint(_config.Url, "currency")).Result.ToList();

            if (!currenciesFromAdresses.Any())
            {
                return NoChanges();
            }

            // On resync, all imported currencies are deleted only once the API has listed some,
            // and are replaced by them; a failed or empty fetch leaves them as they are.
            if (_config.Resync)
            {
                _importService.DeleteAll(_config.CompanyId);
            }

            foreach (var currency in currenciesFromAdresses)
            {
                _importService.Import(new ImportedCurrenciesModel(currency, _config));
            }

            return CompletedWithChanges();
        }
    }
}

/*
 * Imports the company's currency list from Visma eEkonomi, first clearing every previously
 * imported currency on a resync. Each currency is passed to the imported-currency service, and the
 * run reports whether at least one import succeeded.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Currencies
{
    public class ImportCurrencies : BaseExternalSync
    {
        private readonly IImportedCurrencyService _importedCurrencyService;
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;

        private readonly ImportCurrenciesConfig _config;

        public ImportCurrencies(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedCurrencyService importedCurrencyService, ImportCurrenciesConfig config)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedCurrencyService = importedCurrencyService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // Deletion precedes the fetch so that the freshly imported currencies are not removed.
            if (_config.Resync)
            {
                _importedCurrencyService.DeleteAll(_config.CompanyId);
            }

            // This call takes no date, so every run fetches the full currency list, resync or not.
            var currencies = _vismaEEkonomiRepository.GetCurrencies();

            var hasImported = false;

            foreach (var currency in currencies)
            {
                var wasImported = _importedCurrencyService.Import(new ImportedCurrencyModel(currency, _config));

                if (wasImported)
                {
                    hasImported = true;
                }
            }

            return Completed(hasImported);
        }
    }
}

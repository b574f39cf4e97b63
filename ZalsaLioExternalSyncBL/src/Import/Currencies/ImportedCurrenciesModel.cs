/*
 * Carries only the currency code from the API, the sync config's company and an empty delete flag
 * into the imported-currency model.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.Currencies
{
    public class ImportedCurrenciesModel : IImportedCurrencyModel
    {
        private readonly CurrencyResponse _currency;
        private readonly ImportCurrenciesConfig _config;

        public ImportedCurrenciesModel(CurrencyResponse currency, ImportCurrenciesConfig config)
        {
            _currency = currency;
            _config = config;
        }

        /// <summary>
        /// Not nullable here, so a missing company arrives as int.MinValue rather than null.
        /// </summary>
        public int Company => _config.CompanyId;
        public int? NoDelete => null;
        public string Code => _currency.Id;
    }
}

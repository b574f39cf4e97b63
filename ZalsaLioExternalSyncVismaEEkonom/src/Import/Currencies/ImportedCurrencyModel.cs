/*
 * Adapts one Visma eEkonomi currency to the importer's currency contract, carrying only its code
 * and the configured company, with no delete guard set.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using Currency = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Currency;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Currencies
{
    internal class ImportedCurrencyModel : IImportedCurrencyModel
    {
        private readonly ImportCurrenciesConfig _config;
        private readonly Currency _currency;

        public ImportedCurrencyModel(Currency currency, ImportCurrenciesConfig config)
        {
            _currency = currency;
            _config = config;
        }

        /// <summary>
        /// Throws when the configuration has no company, at the moment the importer reads it.
        /// </summary>
        public int Company => _config.CompanyId;
        public int? NoDelete => null;
        public string Code => _currency.Code;
    }
}

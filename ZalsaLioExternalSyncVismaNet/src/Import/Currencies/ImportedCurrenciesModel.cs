/*
 * Exposes one Visma.net currency to the imported-currency service as its Id code plus the
 * configured company.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Currencies
{
    internal class ImportedCurrenciesModel : IImportedCurrencyModel
    {
        private readonly ImportCurrenciesConfig _config;
        private readonly Currency _currency;

        public ImportedCurrenciesModel(ImportCurrenciesConfig config, Currency currency)
        {
            _config = config;
            _currency = currency;
        }

        /// <summary>
        /// Company is a plain int here, unlike the nullable company fields of the other import
        /// models, and comes from the config's CompanyId.
        /// </summary>
        public int Company
        {
            get { return _config.CompanyId; }
        }

        public int? NoDelete => null;

        public string Code => _currency.Id;
    }
}

/*
 * Wraps one fetched Currency record as a currency import row. The code comes from the record, the
 * company comes from the import config on each read, and NoDelete is always null.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Currencies
{
    internal class ImportedCurrenciesModel : IImportedCurrencyModel
    {
        private readonly Currency _currency;
        private readonly ImportCurrenciesConfig _config;

        public ImportedCurrenciesModel(Currency currency, ImportCurrenciesConfig config)
        {
            _currency = currency;
            _config = config;
        }

        public string Code => _currency.Code;

        public int Company => _config.CompanyId;

        public int? NoDelete => null;
    }
}

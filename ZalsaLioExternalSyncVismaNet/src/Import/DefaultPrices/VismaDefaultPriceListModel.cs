/*
 * Describes the single default price list that receives default prices. It is identified by the
 * fixed number PRICELIST_NO and named from the config's BasePriceListDescription.
 */
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.ExternalSync.VismaNet.Import.DefaultPrices
{
    public class VismaDefaultPriceListModel : IImportedPriceListModel
    {
        private readonly ImportDefaultPricesConfig _config;

        public const string PRICELIST_NO = "VISMADEFAULTPRICELIST";

        public VismaDefaultPriceListModel(ImportDefaultPricesConfig config)
        {
            _config = config;
        }

        public string No => PRICELIST_NO;
        public int? Company => _config.CompanyId;
        public string Name => _config.BasePriceListDescription;
        public string Note => null;
        public int? NoDelete => 1;
    }
}

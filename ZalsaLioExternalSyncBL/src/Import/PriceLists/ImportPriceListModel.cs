/*
 * Presents one price list from the repository as an IImportedPriceListModel. The number and name
 * come from the price list and the company comes from the sync config, while Note and NoDelete are
 * fixed nulls.
 */
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.ExternalSync.BL.Import.PriceLists
{
    public class ImportPriceListModel : IImportedPriceListModel
    {
        private readonly PriceList _priceList;
        private readonly ImportPriceListsConfig _config;

        public ImportPriceListModel(PriceList priceList, ImportPriceListsConfig config)
        {
            _priceList = priceList;
            _config = config;
        }

        public string No => _priceList.No;
        public int? Company => _config.CompanyId;
        public string Name => _priceList.Name;
        public string Note => null;
        public int? NoDelete => null;
    }
}

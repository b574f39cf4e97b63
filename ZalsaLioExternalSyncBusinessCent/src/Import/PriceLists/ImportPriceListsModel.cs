/*
 * Exposes one fetched PriceList as a price list import row. Number and name come from the record,
 * and company comes from the config on each read.
 */
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.PriceLists;

internal class ImportPriceListsModel : IImportedPriceListModel
{
    private readonly PriceList _priceList;
    private readonly ImportPriceListsConfig _config;

    public ImportPriceListsModel(PriceList priceList, ImportPriceListsConfig config)
    {
        _priceList = priceList;
        _config = config;
    }

    public string No => _priceList.Number;
    public int? Company => _config.CompanyId;
    public string Name => _priceList.Name;
    /// <summary>
    /// Note and NoDelete stay null unless a caller sets them.
    /// </summary>
    public string Note { get; set; }
    public int? NoDelete { get; set; }
}

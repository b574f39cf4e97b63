/*
 * Maps one Visma price list onto the imported price list model, using the Visma id as the list
 * number and keeping its name. Note and no-delete stay null.
 */
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PriceListsPro;

public class ImportPriceListsModel : IImportedPriceListModel
{
    private readonly PriceListPro _priceList;
    private readonly ImportPriceListsConfig _config;

    public ImportPriceListsModel(PriceListPro priceList, ImportPriceListsConfig config)
    {
        _priceList = priceList;
        _config = config;
    }

    public string? No => _priceList.Id;
    public int? Company => _config.CompanyId;
    public string? Name => _priceList.Name;
    public string? Note => null;
    public int? NoDelete => null;
}

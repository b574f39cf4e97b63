/*
 * Describes the one constant price list, numbered "1" and named "Prislista 1". Only the company is
 * taken from the config.
 */
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PriceLists;

public class ImportPriceListsModel : IImportedPriceListModel
{
    private readonly ImportPriceListsConfig _config;

    public ImportPriceListsModel(ImportPriceListsConfig config)
    {
        _config = config;
    }

    public string? No => "1";
    public int? Company => _config.CompanyId;
    public string Name => "Prislista 1";
    public string? Note => null;
    public int? NoDelete => null;
}

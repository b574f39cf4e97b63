/*
 * Describes a price list built from just a price code, which serves as both its number and its
 * name. The company comes from the config, Note is null and NoDelete is always 1.
 */
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Prices;

public class PriceCodePriceListModel : IImportedPriceListModel
{
    public string No => _priceCode;
    public int? Company => _config.CompanyId;
    public string Name => _priceCode;
    public string Note => null;
    public int? NoDelete => 1;

    private readonly ImportPricesConfig _config;
    private readonly string _priceCode;

    public PriceCodePriceListModel(ImportPricesConfig config, string priceCode)
    {
        _config = config;
        _priceCode = priceCode;
    }
}

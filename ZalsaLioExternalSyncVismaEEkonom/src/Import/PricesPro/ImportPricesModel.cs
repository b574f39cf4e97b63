/*
 * Maps one article and one of its Pro prices onto the imported price model. It takes the article
 * number, the net price and the id of the price's sales price list. Validity dates, Guid and
 * no-delete are left null.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PricesPro;

public class ImportPricesModel : IImportedPriceModel
{
    private readonly ImportPricesConfig _config;
    private readonly VismaEEkonomiApi.Models.Import.Article _article;
    private readonly VismaEEkonomiApi.Models.Import.PricePro _price;

    public ImportPricesModel(ImportPricesConfig config, VismaEEkonomiApi.Models.Import.Article article,
        VismaEEkonomiApi.Models.Import.PricePro price)
    {
        _config = config;
        _article = article;
        _price = price;
    }

    public int? Company => _config.CompanyId;
    public string No => _article.Number;
    public decimal? Price => _price.NetPrice;
    public string PriceList => _price.SalesPriceListId;
    public int? NoDelete => null;
    public Guid? Guid => null;
    public DateTime? Start => null;
    public DateTime? End => null;
}

/*
 * Builds one imported price row from a price-list entry and its matched article. Price and price
 * list come from the entry, the article number from the article, and the company from the config.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PricesPro;

public class ImportPricesModel : IImportedPriceModel
{
    private readonly Article _article;
    private readonly ImportPricesConfig _config;
    private readonly PricePro _price;

    public ImportPricesModel(ImportPricesConfig config, Article article, PricePro price)
    {
        _article = article;
        _config = config;

        _price = price;
    }

    public int? Company => _config.CompanyId;
    /// <summary>
    /// Null when the caller found no article for the entry's ArticleId.
    /// </summary>
    public string No => _article?.Number;
    public decimal? Price => _price.Price;
    public string PriceList => _price.SalesPriceListId;

    public int? NoDelete => null;
    public Guid? Guid => null;
    public DateTime? Start => null;
    public DateTime? End => null;
}

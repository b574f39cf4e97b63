/*
 * Adapts one inventory item to the article import model. Name, number, unit and buy price come
 * from the item, and the company comes from the config. Supplier number is 0, and every account
 * field and the badge are null. Price, VAT percent, the house work fields and the category are
 * get-only properties that are never assigned, so they stay null.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.MelroroArticles;

internal class ImportMelroroArticlesModel : IImportMelroroArticleModel
{
    public int? CompanyId => _config.CompanyId;
    public string UnitName => _article.baseUnit;
    public decimal? Price { get; }
    public decimal? PriceBuy => _article.CurrentCost;
    public string Name => _article.description;
    public string ArticleNo => _article.inventoryNumber;
    public decimal? VatPercent { get; }
    public string SalesAccount => null;
    public string ConstructionAccount => null;
    public string EuAccount => null;
    public string EuVatAccount => null;
    public string ExportAccount => null;
    public string PurchaseAccount => null;
    public string StockAccount => null;
    public int? HouseWork { get; }
    public int? HouseWorkType { get; }
    public int? SupplierNo => 0;
    public string Badge => null;
    public int? ArticleCategory { get; }
    /// <summary>
    /// Any status other than exactly "Active", including null or a different letter case, marks the
    /// article as deleted (1).
    /// </summary>
    public int? Deleted => _article.status == "Active" ? 0 : 1;

    private readonly ImportMelroroArticlesConfig _config;
    private readonly Inventory _article;

    public ImportMelroroArticlesModel(ImportMelroroArticlesConfig config, Inventory article)
    {
        _config = config;
        _article = article;
    }
}

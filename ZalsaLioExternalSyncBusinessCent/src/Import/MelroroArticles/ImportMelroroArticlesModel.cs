/*
 * Adapts one Business Central item, plus the import config, to the article model that the article
 * service imports; fields with no source are always null.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.MelroroArticles;

internal class ImportMelroroArticlesModel : IImportMelroroArticleModel
{
    private readonly ImportMelroroArticlesConfig _config;
    private readonly Item _item;

    public ImportMelroroArticlesModel(ImportMelroroArticlesConfig config, Item item)
    {
        _config = config;
        _item = item;
    }

    /// <summary>
    /// Reads the config's CompanyId, which throws when the sync config has no company.
    /// </summary>
    public int? CompanyId => _config.CompanyId;
    public string UnitName => _item.BaseUnit;
    public decimal? Price => null;
    public decimal? PriceBuy => _item.PriceBuy;
    public string Name => _item.Name;
    public string ArticleNo => _item.No;
    public decimal? VatPercent => _item.VatPercent;
    public string SalesAccount => null;
    public string ConstructionAccount => null;
    public string EuAccount => null;
    public string EuVatAccount => null;
    public string ExportAccount => null;
    public string PurchaseAccount => null;
    public string StockAccount => null;
    /// <summary>
    /// The booleans HouseWork and Inactive become 1 or 0.
    /// </summary>
    public int? HouseWork => _item.HouseWork ? 1 : 0;
    /// <summary>
    /// HouseWorkType falls back to 0 when the text is not an integer, so "2" gives 2 and "" gives
    /// 0. ArticleCategory below falls back to null instead.
    /// </summary>
    public int? HouseWorkType => int.TryParse(_item.HouseWorkType, out var houseWorkType) ? houseWorkType : 0;
    public int? SupplierNo => null;
    public string Badge => null;
    public int? ArticleCategory => int.TryParse(_item.ItemCategory, out var articleCategory) ? articleCategory : null;
    public int? Deleted => _item.Inactive ? 1 : 0;
}

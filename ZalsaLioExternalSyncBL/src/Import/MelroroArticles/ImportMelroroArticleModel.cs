/*
 * Adapts one article from the external API, together with the company details and sync config,
 * into the model the article import service reads. Every property is computed on read from the
 * wrapped objects, and fields the API does not supply are left null or fixed.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.MelroroArticles;

public class ImportMelroroArticleModel : IImportMelroroArticleModel
{
    private readonly ArticleResponse _article;
    private readonly CompanyResponse _company;
    private readonly ImportMelroroArticlesConfig _config;

    public ImportMelroroArticleModel(ArticleResponse article, CompanyResponse company, ImportMelroroArticlesConfig config)
    {
        _article = article;
        _company = company;
        _config = config;
    }

    public string? UnitName => _article.UnitCostPrice;
    public decimal? Price => default(decimal?);
    public decimal? PriceBuy => default(decimal?);
    public string Name => _article.Name;
    public string ArticleNo => _article.Id;
    public int? CompanyId => _config.CompanyId;
    /// <summary>
    /// A VAT-less company gets 0 for every article without consulting the article's VAT code;
    /// otherwise the rate comes from MapVat.
    /// </summary>
    public decimal? VatPercent => _company.Vat.VatLess ? 0 : HelperMethods.MapVat(_company, _article.VatCode);

    public string? SalesAccount => string.IsNullOrWhiteSpace(_article.Account) ? null : _article.Account;
    public string? ConstructionAccount => null;
    public string? EuAccount => null;
    public string? EuVatAccount => null;
    public string? ExportAccount => null;
    public string? PurchaseAccount => null;
    public string? StockAccount => null;

    public int? HouseWork => default(int?);
    public int? HouseWorkType => default(int?);
    public int? SupplierNo => 0;
    public string? Badge => null;
    
    public int? ArticleCategory => default(int?);
    /// <summary>
    /// Closed maps to 1, open to 0.
    /// </summary>
    public int? Deleted => _article.Closed ? 1 : 0;
}

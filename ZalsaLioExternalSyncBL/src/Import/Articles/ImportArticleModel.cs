/*
 * Adapts one article from the API to the imported-article model, together with the company details
 * that the integration fetches once per run; no account other than the sales account is mapped.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.Articles
{
    public class ImportArticleModel : IImportedArticleModel
    {
        private readonly ArticleResponse _article;
        private readonly CompanyResponse _company;
        private readonly ImportArticlesConfig _config;

        public ImportArticleModel(ArticleResponse article, CompanyResponse company, ImportArticlesConfig config)
        {
            _article = article;
            _company = company;
            _config = config;
        }


        public int? CompanyId => _config.CompanyId;
        public string No => _article.Id;
        /// <summary>
        /// A missing cost price becomes 0.
        /// </summary>
        public decimal PriceBuy => _article.CostPrice.GetValueOrDefault();
        public string Name => _article.Name;
        public int? NoDelete => null;
        public System.Guid? GuidId => null;
        /// <summary>
        /// A company flagged VatLess gets 0 for every article; otherwise the company maps the
        /// article's VAT code to a percent.
        /// </summary>
        public decimal? VatPercent => _company.Vat.VatLess ? decimal.Zero : _company.MapVat(_article.VatCode);
        /// <summary>
        /// An empty or whitespace-only account is passed on as null rather than as a blank string.
        /// </summary>
        public string SalesAccount => !string.IsNullOrWhiteSpace(_article.Account) ? _article.Account : null;


        //Following fields isn't supported, so set to null.
        public string ConstructionAccount => null;
        public string EuAccount => null;
        public string EuVatAccount => null;
        public string ExportAccount => null;
        public string PurchaseAccount => null;
        public string StockAccount => null;
        public int? HouseWork => null;
        public int? HouseWorkType => null;
    }
}

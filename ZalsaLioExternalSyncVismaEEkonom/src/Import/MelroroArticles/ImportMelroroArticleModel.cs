/*
 * Turns one article from the accounting API, its account coding and the sync config into the
 * import model that the article service consumes. Each property is computed when it is read from
 * the three constructor arguments; nothing is stored apart from the references. The model always
 * leaves price, purchase price, purchase and stock account, badge and category null, and always
 * sets supplier number to 0.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.MelroroArticles
{
    public class ImportMelroroArticleModel : IImportMelroroArticleModel
    {
        private readonly Article _article;
        private readonly ImportMelroroArticlesConfig _config;
        
        private readonly ArticleAccountCoding _articleAccountCoding;

        public int? CompanyId => _config.CompanyId;
        public string UnitName => _article.UnitName;
        public decimal? Price => null;
        public decimal? PriceBuy => null;
        public string Name => _article.Name;
        public string ArticleNo => _article.Number;
        /// <summary>
        /// The coding holds the rate as a fraction, so a rate of 0.25 becomes 25.
        /// </summary>
        public decimal? VatPercent => _articleAccountCoding.VatRatePercent * 100;
        public string SalesAccount => _articleAccountCoding.DomesticSalesSubjectToVatAccountNumber.ToString();
        public string ConstructionAccount => _articleAccountCoding.DomesticSalesSubjectToReversedConstructionVatAccountNumber.ToString();
        public string EuAccount => _articleAccountCoding.ForeignSalesVatExemptWithinEuAccountNumber.ToString();
        public string EuVatAccount => _articleAccountCoding.ForeignSalesSubjectToVatWithinEuAccountNumber.ToString();
        public string ExportAccount => _articleAccountCoding.ForeignSalesVatExemptOutsideEuAccountNumber.ToString();
        public string PurchaseAccount => null;
        public string StockAccount => null;
        /// <summary>
        /// A missing house work type becomes 0 first, so null and 0 both give 0, and any other
        /// value gives 1.
        /// </summary>
        public int? HouseWork => _article.HouseWorkType.GetValueOrDefault() == 0 ? 0 : 1;
        /// <summary>
        /// A null type is read as 0 before the cast, then HelperMethods maps the raw number, as a
        /// VismaHouseWorkType, to the local house work type.
        /// </summary>
        public int? HouseWorkType => (int?) HelperMethods.TranslateHouseWorkType((VismaHouseWorkType) _article.HouseWorkType.GetValueOrDefault());
        public int? SupplierNo => 0;
        public string Badge => null;
        public int? ArticleCategory => null;
        /// <summary>
        /// Gives 1 only when IsActive compares equal to false, and 0 otherwise.
        /// </summary>
        public int? Deleted => _article.IsActive == false ? 1 : 0;

        public ImportMelroroArticleModel(Article article, ArticleAccountCoding articleAccountCoding, ImportMelroroArticlesConfig config)
        {
            _article = article;
            _config = config;
            _articleAccountCoding = articleAccountCoding;
        }
    }
}

/*
 * Adapts one parsed EdiArticle, together with the resolved supplier and the import config, to the
 * model that IMelroroArticleService.Import reads. Every property reads its source each time it is
 * accessed.
 */
using ZalsaLio.Core.Services.Article;

namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    public class EdiImportMelroroArticleModel : IImportMelroroArticleModel
    {
        private readonly EdiArticle _article;
        private readonly IArticleSupplierModelResult _supplier;
        private readonly IArticlePriceImportConfig _config;

        public EdiImportMelroroArticleModel(EdiArticle article, IArticleSupplierModelResult supplier, IArticlePriceImportConfig config)
        {
            _article = article;
            _supplier = supplier;
            _config = config;
        }

        public string UnitName => _article.Unit;

        public decimal? Price => _article.Price;

        public decimal? PriceBuy => _article.PriceBuy;

        public string Name => _article.Name;

        /// <summary>
        /// The config prefix keeps different suppliers' numbers apart: prefix "AH" and article
        /// "123" give "AH123". The price model uses the number without the prefix.
        /// </summary>
        public string ArticleNo => _config.ArticleNoPrefix + _article.ArticleNo;

        public int? CompanyId => _config.CompanyId;

        /// <summary>
        /// VAT, the accounts, the house-work fields and Deleted are always null here, because the
        /// file supplies none of them.
        /// </summary>
        public decimal? VatPercent => null;

        public string SalesAccount => null;

        public string ConstructionAccount => null;

        public string EuAccount => null;

        public string EuVatAccount => null;

        public string ExportAccount => null;

        public string PurchaseAccount => null;

        public string StockAccount => null;

        public int? HouseWork => null;

        public int? HouseWorkType => null;

        public int? SupplierNo => _supplier.SupplierNumber;

        /// <summary>
        /// The badge carries the EAN from the file.
        /// </summary>
        public string Badge => _article.Ean;

        public int? ArticleCategory => _config.ArticleCategory;

        public int? Deleted => null;
    }
}

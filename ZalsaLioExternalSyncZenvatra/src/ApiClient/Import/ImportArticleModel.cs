/*
 * Adapts a fetched Product and the sync config into the article-import model. Name, article number
 * and badge are read live from the product, the company comes from the config, and all account,
 * VAT and house-work fields are fixed at null. Price, buy price, unit, supplier and category are
 * settable and are filled in by the caller.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;

namespace ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import
{
    public class ImportArticleModel : IImportMelroroArticleModel
    {
        private readonly IEdiWithArticleImportConfig _config;
        private readonly Product _product;

        public ImportArticleModel(IEdiWithArticleImportConfig config, Product product)
        {
            _config = config;
            _product = product;
        }

        public string UnitName { get; set; }
        public decimal? Price { get; set; }
        public decimal? PriceBuy { get; set; }

        public string Name => _product.Description;
        public string ArticleNo => _product.Number;
        public int? CompanyId => _config.CompanyId;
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
        public int? SupplierNo { get; set; }
        public string Badge => _product.Ean;
        public int? ArticleCategory { get; set; }
        /// <summary>
        /// Fixed at 0 for every article built through this model.
        /// </summary>
        public int? Deleted => 0;
    }
}

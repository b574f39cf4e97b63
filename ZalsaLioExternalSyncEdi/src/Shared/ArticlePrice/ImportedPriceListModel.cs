/*
 * Describes the supplier's price list for import. The number comes from Run (the supplier number
 * plus 1000), the name comes from the supplier, and the company comes from the config.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    internal class ImportedPriceListModel : IImportedPriceListModel
    {
        private readonly IArticleSupplierModelResult _supplier;
        private readonly IArticlePriceImportConfig _config;

        public ImportedPriceListModel(IArticleSupplierModelResult supplier, IArticlePriceImportConfig config, string no)
        {
            _supplier = supplier;
            _config = config;

            No = no;
        }

        public string No { get; }

        public int? Company => _config.CompanyId;

        public string Name => _supplier.Name;

        public string Note => null;

        /// <summary>
        /// Fixed at 1, the same value the per-article price rows use.
        /// </summary>
        public int? NoDelete => 1;
    }
}

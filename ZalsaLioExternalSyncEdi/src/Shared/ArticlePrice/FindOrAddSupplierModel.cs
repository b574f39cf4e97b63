/*
 * Passes only the configured supplier name to FindOrAddSupplier, whose result supplies the
 * supplier number used for the price list number.
 */
using ZalsaLio.Core.Services.Article;

namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    public class FindOrAddSupplierModel : IFindOrAddSupplierModel
    {
        private readonly IArticlePriceImportConfig _config;

        public FindOrAddSupplierModel(IArticlePriceImportConfig config)
        {
            _config = config;
        }

        public string SupplierName => _config.SupplierName;
    }
}

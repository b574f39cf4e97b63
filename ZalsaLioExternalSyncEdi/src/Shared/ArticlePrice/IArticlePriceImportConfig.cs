/*
 * Settings for the article price import; ImportPricelist controls both the price list import and
 * the per-article price imports.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    public interface IArticlePriceImportConfig : IExternalSyncConfig
    {
        string SupplierName { get; }
        string ArticleNoPrefix { get; }
        int? ArticleCategory { get; }
        bool ImportPricelist { get; }
    }
}

/*
 * Exposes the Elkedjan price import settings read from the generic sync record's parameters.
 * Parameter1 and Parameter2 are the article and discount file paths, and Parameter3 is an article
 * number prefix. Parameter5 sets whether a price list is imported, and Parameter9 is an optional
 * article category.
 */
using ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.ArticlePrice
{
    public class ElkedjanArticlePriceImportConfig : BaseExternalSyncConfig, IElkedjanArticlePriceImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ElkedjanArticlePriceImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string ArticleFile => _syncConfig.Parameter1;

        public string DiscountFile => _syncConfig.Parameter2;

        public string ArticleNoPrefix => _syncConfig.Parameter3;

        /// <summary>
        /// A null or empty Parameter4 falls back to "Elkedjan"; any other value overrides it.
        /// </summary>
        public string SupplierName => string.IsNullOrEmpty(_syncConfig.Parameter4) ? "Elkedjan" : _syncConfig.Parameter4;

        public bool ImportPricelist => _syncConfig.Parameter5.ToBoolean();

        public int? ArticleCategory => _syncConfig.Parameter9.ToNullableInt();
    }
}

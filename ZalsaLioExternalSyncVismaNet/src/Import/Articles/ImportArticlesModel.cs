/*
 * Adapts one Visma.net inventory item to the imported-article model. The number, description and
 * current cost come from the item and the company comes from the config; every other field is
 * null. The properties read the item on each access instead of storing values.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Articles
{
    internal class ImportArticlesModel : IImportedArticleModel
    {
        private readonly ImportArticlesConfig _config;
        private readonly Inventory _article;

        public ImportArticlesModel(ImportArticlesConfig config, Inventory article)
        {
            _config = config;
            _article = article;
        }

        public int? CompanyId => _config.CompanyId;

        public string No => _article.inventoryNumber;

        /// <summary>
        /// PriceBuy takes the item's CurrentCost; no other price from the item is used.
        /// </summary>
        public decimal PriceBuy => _article.CurrentCost;

        public string Name => _article.description;

        /// <summary>
        /// From here down, no field is filled from the source item.
        /// </summary>
        public int? NoDelete => null;

        public Guid? GuidId => null;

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
    }
}

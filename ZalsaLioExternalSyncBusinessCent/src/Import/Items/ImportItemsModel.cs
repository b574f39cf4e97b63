/*
 * Maps one Business Central item to the imported-article shape. Number, name, purchase price, VAT
 * percent and Guid come from the item, and the company comes from the config. Every account field
 * is null.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Items
{
    internal class ImportItemsModel : IImportedArticleModel
    {
        private readonly ImportItemsConfig _config;
        private readonly Item _item;

        public ImportItemsModel(ImportItemsConfig config, Item item)
        {
            _config = config;
            _item = item;
        }

        public int? CompanyId => _config.CompanyId;

        public string No => _item.No;

        public decimal PriceBuy => _item.PriceBuy;

        public string Name => _item.Name;

        public int? NoDelete => null;

        public Guid? GuidId => _item.Guid;

        public decimal? VatPercent => _item.VatPercent;

        public string? SalesAccount => null;

        public string? ConstructionAccount => null;

        public string? EuAccount => null;

        public string? EuVatAccount => null;

        public string? ExportAccount => null;

        public string? PurchaseAccount => null;

        public string? StockAccount => null;

        /// <summary>
        /// HouseWork becomes 1 or 0. HouseWorkType keeps a parsed integer, so "3" gives 3, while
        /// null, empty or non-numeric text gives 0.
        /// </summary>
        public int? HouseWork => _item.HouseWork ? 1 : 0;
        public int? HouseWorkType => int.TryParse(_item.HouseWorkType, out var result) ? result : 0;
    }
}

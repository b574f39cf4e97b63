/*
 * Maps one Visma.net inventory item, and optionally the Base price row chosen for it, onto an
 * entry of the fixed default price list. Start and End come only from the Base row, so they stay
 * null without one.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.DefaultPrices
{
    internal class ImportDefaultPricesModel : IImportedPriceModel
    {
        private readonly ImportDefaultPricesConfig _config;
        private readonly Inventory _article;
        private readonly CustomerSalesPrice _basePrice;

        public ImportDefaultPricesModel(ImportDefaultPricesConfig config, Inventory article,
            CustomerSalesPrice basePrice = null)
        {
            _config = config;
            _article = article;
            _basePrice = basePrice;
        }

        public int? Company => _config.CompanyId;
        public string No => _article.inventoryNumber;
        /// <summary>
        /// A missing Base row, or one whose price is null, falls back to the item's DefaultPrice.
        /// </summary>
        public decimal? Price => _basePrice?.price ?? _article.DefaultPrice;
        public string PriceList => VismaDefaultPriceListModel.PRICELIST_NO;
        public int? NoDelete => 1;
        public Guid? Guid => null;

        // Period of the selected base price.
        public DateTime? Start => _basePrice?.effectiveDate;
        public DateTime? End => _basePrice?.expirationDate;
    }
}

/*
 * Models an inventory item: identity, status and type, item class, posting class, VAT and
 * lot/serial references, costs and prices, units of measure, account information, cross
 * references, attributes, warehouse and supplier details, default warehouse locations, packaging,
 * Intrastat and price management data. Cost and price members are decimal and PascalCase, each
 * pinned by JsonProperty to its camelCase key; the others use the key names directly. The class is
 * declared IHasMetadata, like the invoice, payment and sales price types.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    public class Inventory : IHasMetadata {
        /// <summary>
        /// The numeric inventoryId and the string inventoryNumber are separate keys; invoice and
        /// credit note lines refer to items by inventoryNumber.
        /// </summary>
        public int inventoryId { get; set; }
        public string inventoryNumber { get; set; }
        public string status { get; set; }
        public string type { get; set; }
        public string description { get; set; }
        public string body { get; set; }
        public Itemclass itemClass { get; set; }
        public Postingclass postingClass { get; set; }
        public Vatcode vatCode { get; set; }
        public Lotserialclass lotSerialClass { get; set; }

        [JsonProperty("defaultPrice")]
        public decimal DefaultPrice { get; set; }

        [JsonProperty("pendingCost")]
        public decimal PendingCost { get; set; }
        /// <summary>
        /// The cost dates are non-nullable, unlike the validity dates in CustomerSalesPrice, so
        /// missing values read as DateTime.MinValue.
        /// </summary>
        public DateTime pendingCostDate { get; set; }

        [JsonProperty("currentCost")]
        public decimal CurrentCost { get; set; }
        public DateTime effectiveDate { get; set; }

        [JsonProperty("lastCost")]
        public decimal LastCost { get; set; }
        public DateTime lastModifiedDateTime { get; set; }
        public string baseUnit { get; set; }
        public string salesUnit { get; set; }
        public string purchaseUnit { get; set; }
        public bool stockItem { get; set; }
        public bool kitItem { get; set; }
        public Accountinformation accountInformation { get; set; }
        public Costpricestatistics costPriceStatistics { get; set; }
        /// <summary>
        /// Collection members stay null, not empty, when their key is absent from the JSON.
        /// </summary>
        public Crossreference[] crossReferences { get; set; }
        public Attachment[] attachments { get; set; }
        public Attribute[] attributes { get; set; }
        public Warehousedetail[] warehouseDetails { get; set; }
        /// <summary>
        /// Each inventoryUnits entry relates a fromUnit to a toUnit for this item; baseUnit,
        /// salesUnit and purchaseUnit above name the units themselves.
        /// </summary>
        public Inventoryunit[] inventoryUnits { get; set; }
        public Defaultwarehouse defaultWarehouse { get; set; }
        public Defaultissuefrom defaultIssueFrom { get; set; }
        public Defaultreceiptto defaultReceiptTo { get; set; }
        public Supplierdetail[] supplierDetails { get; set; }
        public Salescategory[] salesCategories { get; set; }
        public Packaging packaging { get; set; }
        public Intrastat intrastat { get; set; }

        [JsonProperty("recommendedPrice")]
        public decimal RecommendedPrice { get; set; }
        /// <summary>
        /// The price manager comes both as the string priceManagerID and as a nested priceManager
        /// object, and each binds from its own key. The same holds for priceClassID and priceClass.
        /// </summary>
        public string priceManagerID { get; set; }
        public Pricemanager priceManager { get; set; }
        public PriceClass priceClass { get; set; }
        /// <summary>
        /// priceWorkgroupID is an int, so it reads as 0 when absent.
        /// </summary>
        public int priceWorkgroupID { get; set; }
        public string priceClassID { get; set; }
        public string note { get; set; }
        public string errorInfo { get; set; }

        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }
}

/*
 * Holds one sales price record for an inventory item and unit, with its price type and code, break
 * quantity, price, currency, promotion flag and validity dates. The class is declared
 * IHasMetadata.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    public class CustomerSalesPrice : IHasMetadata {
        public int recordId { get; set; }
        public string priceType { get; set; }
        public string priceCode { get; set; }
        public string inventoryId { get; set; }
        public string description { get; set; }
        public string uoM { get; set; }
        public bool promotion { get; set; }
        public decimal breakQty { get; set; }
        public decimal price { get; set; }
        public string currency { get; set; }
        /// <summary>
        /// These two dates are nullable, so a missing or null key reads as null, unlike
        /// lastModifiedDateTime, which falls back to DateTime.MinValue.
        /// </summary>
        public DateTime? effectiveDate { get; set; }
        public DateTime? expirationDate { get; set; }
        public DateTime lastModifiedDateTime { get; set; }

        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }
}

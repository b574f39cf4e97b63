/*
 * These classes give the JSON shape of an order and its lines for Newtonsoft.Json. Each
 * JsonProperty maps a PascalCase property to the camelCase field name. Ids, references and the
 * invoice date are plain strings, so the caller must supply them already in the format the
 * receiving API expects. Lines starts as an empty list, so callers can add lines without a null
 * check, and an order with no lines serializes as an empty array.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Models
{
    /// <summary>
    /// An order as sent to create it, with its lines.
    /// </summary>
    public class OrderBase
    {
        [JsonProperty(PropertyName = "costCenterId")]
        public string CostCenterId { get; set; }
        [JsonProperty(PropertyName = "box")]
        public string Box { get; set; }
        [JsonProperty(PropertyName = "city")]
        public string City { get; set; }
        [JsonProperty(PropertyName = "comment")]
        public string Comment { get; set; }
        [JsonProperty(PropertyName = "customerId")]
        public string CustomerId { get; set; }
        [JsonProperty(PropertyName = "customerOrderNumber")]
        public string CustomerOrderNumber { get; set; }
        /// <summary>
        /// The date is a string and is sent exactly as the caller formats it.
        /// </summary>
        [JsonProperty(PropertyName = "invoiceDate")]
        public string InvoiceDate { get; set; }
        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }
        /// <summary>
        /// This is a non-nullable bool, so it is always written and is false unless set.
        /// </summary>
        [JsonProperty(PropertyName = "noVat")]
        public bool NoVat { get; set; }
        [JsonProperty(PropertyName = "orderReference")]
        public string OrderReference { get; set; }
        [JsonProperty(PropertyName = "ourReference")]
        public string OurReference { get; set; }
        [JsonProperty(PropertyName = "projectId")]
        public string ProjectId { get; set; }
        [JsonProperty(PropertyName = "street")]
        public string Street { get; set; }
        [JsonProperty(PropertyName = "zip")]
        public string Zip { get; set; }
        [JsonProperty(PropertyName = "yourReference")]
        public string YourReference { get; set; }
        /// <summary>
        /// Initialized here so that Lines.Add works on a new order.
        /// </summary>
        [JsonProperty(PropertyName = "lines")]
        public List<OrderLine> Lines { get; set; } = new List<OrderLine>();
    }

    /// <summary>
    /// One order line; a text line carries only its description.
    /// </summary>
    public class OrderLine
    {
        [JsonProperty(PropertyName = "articleId")]
        public string ArticleId { get; set; }
        [JsonProperty(PropertyName = "description")]
        public string Description { get; set; }
        /// <summary>
        /// Because these decimals are non-nullable, a text line with only Description set still
        /// writes its quantities, price and discount as 0.
        /// </summary>
        [JsonProperty(PropertyName = "deliveredQuantity")]
        public decimal DeliveredQuantity { get; set; }
        [JsonProperty(PropertyName = "orderedQuantity")]
        public decimal OrderedQuantity { get; set; }
        [JsonProperty(PropertyName = "unitPrice")]
        public decimal UnitPrice { get; set; }
        [JsonProperty(PropertyName = "discountPercentage")]
        public decimal DiscountPercentage { get; set; }
        /// <summary>
        /// A line carries its own project and cost center fields, separate from the order's.
        /// </summary>
        [JsonProperty(PropertyName = "projectId")]
        public string ProjectId { get; set; }
        [JsonProperty(PropertyName = "unit")]
        public string Unit { get; set; }
        [JsonProperty(PropertyName = "costCenterId")]
        public string CostCenterId { get; set; }
        [JsonProperty(PropertyName = "accountId")]
        public string AccountId { get; set; }
    }
}

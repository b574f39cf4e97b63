/*
 * Json.NET target for one article record, where each property takes the JSON key named in its
 * attribute. Quantities and prices are nullable decimals that stay null when the key is missing or
 * null. Their unit fields are kept as plain strings.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class ArticleResponse
    {
        [JsonProperty("account")]
        public string Account { get; set; }

        [JsonProperty("availableStock")]
        public decimal? AvailableStock { get; set; }

        [JsonProperty("barcode")]
        public string Barcode { get; set; }

        /// <summary>
        /// Non-nullable, so a missing key leaves false, but an explicit JSON null makes
        /// deserialization of the whole record fail.
        /// </summary>
        [JsonProperty("closed")]
        public bool Closed { get; set; }

        [JsonProperty("comment")]
        public string Comment { get; set; }

        [JsonProperty("costPrice")]
        public decimal? CostPrice { get; set; }

        /// <summary>
        /// There is one description property per suffix, and none falls back to Name when it is
        /// missing.
        /// </summary>
        [JsonProperty("descriptionDE")]
        public string DescriptionDE { get; set; }

        [JsonProperty("descriptionES")]
        public string DescriptionES { get; set; }

        [JsonProperty("descriptionFR")]
        public string DescriptionFR { get; set; }

        [JsonProperty("descriptionIT")]
        public string DescriptionIT { get; set; }

        [JsonProperty("descriptionUK")]
        public string DescriptionUK { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// Nullable, unlike Closed, so an absent value can still be told apart from false.
        /// </summary>
        [JsonProperty("inactive")]
        public bool? Inactive { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("orderingPoint")]
        public decimal? OrderingPoint { get; set; }

        [JsonProperty("orderingQuantity")]
        public decimal? OrderingQuantity { get; set; }

        [JsonProperty("physicalStock")]
        public decimal? PhysicalStock { get; set; }

        /// <summary>
        /// The five numbered price levels are separate properties, and each has a UnitSellPrice
        /// property with the same number further down.
        /// </summary>
        [JsonProperty("sellPrice1")]
        public decimal? SellPrice1 { get; set; }

        [JsonProperty("sellPrice2")]
        public decimal? SellPrice2 { get; set; }

        [JsonProperty("sellPrice3")]
        public decimal? SellPrice3 { get; set; }

        [JsonProperty("sellPrice4")]
        public decimal? SellPrice4 { get; set; }

        [JsonProperty("sellPrice5")]
        public decimal? SellPrice5 { get; set; }

        [JsonProperty("sellPriceIncVat")]
        public decimal? SellPriceIncVat { get; set; }

        [JsonProperty("supplierArticleId")]
        public string SupplierArticleId { get; set; }

        [JsonProperty("supplierId")]
        public string SupplierId { get; set; }

        /// <summary>
        /// Non-nullable int, so a missing key reads as 0 and a JSON null makes deserialization
        /// fail.
        /// </summary>
        [JsonProperty("type")]
        public int Type { get; set; }

        /// <summary>
        /// Unit fields are strings and are not converted to numbers during deserialization.
        /// </summary>
        [JsonProperty("unitCostPrice")]
        public string UnitCostPrice { get; set; }

        [JsonProperty("unitSellPrice1")]
        public string UnitSellPrice1 { get; set; }

        [JsonProperty("unitSellPrice2")]
        public string UnitSellPrice2 { get; set; }

        [JsonProperty("unitSellPrice3")]
        public string UnitSellPrice3 { get; set; }

        [JsonProperty("unitSellPrice4")]
        public string UnitSellPrice4 { get; set; }

        [JsonProperty("unitSellPrice5")]
        public string UnitSellPrice5 { get; set; }

        [JsonProperty("vatCode")]
        public string VatCode { get; set; }

        [JsonProperty("volume")]
        public decimal? Volume { get; set; }

        [JsonProperty("weight")]
        public decimal? Weight { get; set; }
    }
}

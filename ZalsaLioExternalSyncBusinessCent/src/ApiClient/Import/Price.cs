/*
 * Holds one sales price record read from the Business Central API through Json.NET, keyed by the
 * JsonProperty names.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    public class Price
    {
        /// <summary>
        /// No JsonProperty here, so Json.NET binds it by its own name, matched case-insensitively.
        /// </summary>
        public string odataetag { get; set; }

        //"str_no": "420",
        [JsonProperty("str_no")] public string Number { get; set; }

        //"str_name": "sds",
        [JsonProperty("str_name")] public string Name { get; set; }

        //"str_sales_type": "All Customers",
        [JsonProperty("str_sales_type")] public string SalesType { get; set; }

        //"str_pricelist": "29990",
        [JsonProperty("str_pricelist")] public string PriceList { get; set; }

        //"str_sales_code": "",
        [JsonProperty("str_sales_code")] public string SalesCode { get; set; }

        //"date_start": "2023-12-16",
        [JsonProperty("date_start")] public string StartingDate { get; set; }

        //"currencyCode": "",
        [JsonProperty("currencyCode")] public string CurrencyCode { get; set; }

        //"variantCode": "",
        [JsonProperty("variantCode")] public string VariantCode { get; set; }

        //"unitofMeasureCode": "",
        [JsonProperty("unitofMeasureCode")] public string UnitOfMeasureCode { get; set; }

        //"minimumQuantity": 0.0,
        [JsonProperty("minimumQuantity")] public decimal MinimumQuantity { get; set; }

        //"dec_price": 242.0,
        [JsonProperty("dec_price")] public decimal Price0 { get; set; }

        //"date_end": "2023-12-16",
        [JsonProperty("date_end")] public string EndingDate { get; set; }

        /// <summary>
        /// Unlike date_start and date_end, which stay as the strings received, date_modified is
        /// parsed into a DateTime; an absent key leaves DateTime.MinValue.
        /// </summary>
        [JsonProperty("date_modified")] public DateTime date_modified { get; set; }

        /// <summary>
        /// Guid comes from the guid_id key; a missing key leaves Guid.Empty.
        /// </summary>
        [JsonProperty("guid_id")] public Guid Guid { get; set; }
    }
}

/*
 * Holds one item reference record as deserialized from the Business Central API by Json.NET, with
 * each property bound to the JSON key named in its JsonProperty attribute.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    public class ItemReference
    {
        /// <summary>
        /// No JsonProperty here, so Json.NET binds it by its own name, matched case-insensitively.
        /// </summary>
        public string odataetag { get; set; }

        //"str_article_no": "B0122",
        [JsonProperty("str_article_no")] public string ArticleNo { get; set; }

        //"variantCode": "",
        [JsonProperty("variantCode")] public string VariantCode { get; set; }

        //"unitofMeasure": "ETK",
        [JsonProperty("unitofMeasure")] public string UnitOfMeasure { get; set; }

        //"referenceType": "Customer",
        [JsonProperty("referenceType")] public string ReferenceType { get; set; }

        //"str_customer_no": "001",
        [JsonProperty("str_customer_no")] public string CustomerNumber { get; set; }

        //"referenceNo": "B0122",
        [JsonProperty("referenceNo")] public string ReferenceNumber { get; set; }

        //"str_alias": ""
        [JsonProperty("str_alias")] public string Alias { get; set; }

        /// <summary>
        /// A missing key leaves DateTime.MinValue.
        /// </summary>
        [JsonProperty("systemModifiedAt")] public DateTime systemModifiedAt { get; set; }
        [JsonProperty("guid_id")] public Guid Guid { get; set; }
    }
}

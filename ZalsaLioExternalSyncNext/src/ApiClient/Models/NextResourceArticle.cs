/*
 * An article linked to a resource, read across all pages from /resource/article/{resourceId} and
 * mapped from the API's lowercase JSON names.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient.Models
{
    public class NextResourceArticle
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }

        [JsonPropertyName("resourceid")]
        public int ResourceId { get; set; }

        /// <summary>
        /// GetStandardResourceArticle takes the first article with this set, so when several are
        /// set, list order decides which one is returned.
        /// </summary>
        [JsonPropertyName("standard")]
        public bool Standard { get; set; }

        [JsonPropertyName("description")]
        public string Description { get; set; }

        [JsonPropertyName("pricelist")]
        public string PriceList { get; set; }

        /// <summary>
        /// This is non-nullable here, unlike the nullable Changed in the other models, so a null
        /// changed value in the response makes deserialization throw.
        /// </summary>
        [JsonPropertyName("changed")]
        public DateTime Changed { get; set; }

        [JsonPropertyName("created")]
        public DateTime Created { get; set; }

        [JsonPropertyName("accountno")]
        public string AccountNo { get; set; }

        [JsonPropertyName("articlecategory")]
        public string ArticleCategory { get; set; }

        [JsonPropertyName("articleid")]
        public int ArticleId { get; set; }

        [JsonPropertyName("articleno")]
        public string ArticleNo { get; set; }

        [JsonPropertyName("costunit")]
        public decimal CostUnit { get; set; }

        [JsonPropertyName("itemunitid")]
        public int ItemUnitId { get; set; }

        [JsonPropertyName("priceunit")]
        public decimal PriceUnit { get; set; }
    }
}

using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    /// <summary>
    /// Response DTO for profit center from external API.
    /// </summary>
    public class ProfitCenterResponse
    {
        /// <summary>
        /// Gets or sets the profit center ID.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the profit center name.
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets whether the profit center is closed.
        /// </summary>
        [JsonProperty("closed")]
        public bool Closed { get; set; }

        /// <summary>
        /// Gets or sets any comment.
        /// </summary>
        [JsonProperty("comment")]
        public string Comment { get; set; }
    }
}

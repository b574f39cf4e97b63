using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    /// <summary>
    /// Represents the response from an API call to attach a document.
    /// </summary>
    public sealed class AttachDocumentResponse
    {
        /// <summary>
        /// Gets or sets the ID of the attached document.
        /// </summary>
        [JsonProperty("id")]
        public int Id { get; set; }
    }
}

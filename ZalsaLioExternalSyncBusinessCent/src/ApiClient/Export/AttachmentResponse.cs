/*
 * Deserializes the attachment record returned after creation, including the OData media links for
 * the file content.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class AttachmentResponse
    {
        /// <summary>
        /// These two have no JsonProperty, so they bind only to JSON keys matching their own names.
        /// </summary>
        public string odatacontext { get; set; }
        public string odataetag { get; set; }

        [JsonProperty("id")]
        public string AttachmentId { get; set; }
        [JsonProperty("parentId")]
        public string ParentId { get; set; }
        [JsonProperty("parentType")]
        public string ParentType { get; set; }
        [JsonProperty("fileName")]
        public string FileName { get; set; }
        /// <summary>
        /// Size and modification time stay strings, so no number or date parsing happens on read.
        /// </summary>
        [JsonProperty("byteSize")]
        public string Bytes { get; set; }
        [JsonProperty("lastModifiedDateTime")]
        public string Modified { get; set; }

        [JsonProperty("attachmentContent@odata.mediaReadLink")]
        public string ReadLink { get; set; }

        [JsonProperty("attachmentContent@odata.mediaEditLink")]
        public string WriteLink { get; set; }
    }
}

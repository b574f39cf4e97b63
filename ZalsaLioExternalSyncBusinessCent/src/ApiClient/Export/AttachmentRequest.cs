/*
 * Body sent to create an attachment: parent id, parent type and file name, serialized under
 * camelCase JSON keys.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class AttachmentRequest
    {
        [JsonProperty("parentId")]
        public string ParentId { get; set; }
        [JsonProperty("fileName")]
        public string FileName { get; set; }
        [JsonProperty("parentType")]
        public string ParentType { get; set; }
    }
}

/*
 * Maps a PDF document record whose media read link points to the PDF content of its parent.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    public class Pdf 
    {
        public string odatacontext { get; set; }
        public string odataetag { get; set; }
        [JsonProperty("id")]
        public string Id { get; set; }
        [JsonProperty("parentId")]
        public string ParentId { get; set; }
        [JsonProperty("parentType")]
        public string ParentType { get; set; }
        /// <summary>
        /// An OData media read link annotation, which is a URL for fetching the content.
        /// </summary>
        [JsonProperty("pdfDocumentContent@odata.mediaReadLink")]
        public string ReadLink { get; set; }
    }
}

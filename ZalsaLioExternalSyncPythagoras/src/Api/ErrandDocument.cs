/*
 * Describes one document attached to an errand, as the errand document listing returns it,
 * deserialized with System.Text.Json by the API client; its DocumentFileId is the id the client's
 * file download takes to fetch the bytes.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Pythagoras.Api
{
    public class ErrandDocument
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }

        [JsonPropertyName("uid")]
        public string Uid { get; set; }

        [JsonPropertyName("errandId")]
        public int ErrandId { get; set; }

        [JsonPropertyName("phaseTypeId")]
        public int PhaseTypeId { get; set; }

        [JsonPropertyName("documentFileId")]
        public int DocumentFileId { get; set; }

        [JsonPropertyName("documentFileUid")]
        public string DocumentFileUid { get; set; }

        [JsonPropertyName("name")]
        public string Name { get; set; }

        [JsonPropertyName("uploadDate")]
        public long UploadDate { get; set; }

        [JsonPropertyName("dataSize")]
        public int DataSize { get; set; }

        [JsonPropertyName("fileType")]
        public string FileType { get; set; }

        [JsonPropertyName("username")]
        public string Username { get; set; }

        /// <summary>
        /// Nullable, so a missing or null gallery image id in the JSON reads as null rather than 0.
        /// </summary>
        [JsonPropertyName("galleryImageFileId")]
        public int? GalleryImageFileId { get; set; }
    }
}

/*
 * File metadata shape; Modified and ResourceId are nullable, so missing JSON values stay null
 * instead of becoming defaults.
 */
using System;

namespace Melroro.ApiClient.Responses
{
    public class FileInfoResponse
    {
        public string Filename { get; set; }
        public long Size { get; set; }
        public DateTime? Modified { get; set; }
        public string Url { get; set; }
        public string Path { get; set; }
        public int Id { get; set; }
        public int? ResourceId { get; set; }
        public string Resource { get; set; }
    }
}

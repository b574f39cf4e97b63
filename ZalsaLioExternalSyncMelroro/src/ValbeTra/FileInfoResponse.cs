/*
 * File metadata from the repositories; the sync matches files to workorders by ResourceId and
 * detects existing copies by exact Path.
 */
using System;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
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

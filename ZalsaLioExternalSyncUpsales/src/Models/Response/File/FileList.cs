/*
 * File list response envelope: the files, an error block and paging metadata.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Upsales.Models.Response.File {
    public class FileList : IResponse<List<Models.File>> {
        public List<Models.File> data { get; set; }
        public Error error { get; set; }
        public Metadata metadata { get; set; }
    }
}

/*
 * Describes one file part for a multipart upload: its name, MIME type and content stream. The
 * instance owns that stream, and Dispose closes it.
 */
using System.Web;
using System;
using System.IO;

namespace ZalsaLio.ValbeTra.IntegrationHelper.Extensions.Webclient
{
    public class UploadFile : IDisposable
    {
        public UploadFile()
        {
            ContentType = "application/octet-stream";
        }

        public UploadFile(FileInfo fileInfo)
        {
            ContentType = MimeMapping.GetMimeMapping(fileInfo.FullName);
            Filename = Path.GetFileName(fileInfo.FullName);
            // The stream opens here and stays open until Dispose, so wrap the instance in using.
            Stream = File.OpenRead(fileInfo.FullName);
        }

        public UploadFile(string path) : this(new FileInfo(path))
        {}

        public string Filename { get; set; }
        public string ContentType { get; set; }
        public Stream Stream { get; set; }

        public void Dispose()
        {
            Stream.Dispose();
        }
    }
}

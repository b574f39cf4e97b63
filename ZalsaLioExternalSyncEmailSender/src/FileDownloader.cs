/*
 * Fetches a URL with WebRequest and returns its content type, a file name and the body bytes in
 * one DownloadResult. The helpers read from the response before Download disposes it.
 */
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.EmailSender
{
    public class FileDownloader
    {
        public DownloadResult Download(string url)
        {
            using var response = System.Net.WebRequest.Create(url).GetResponse();
        
            return new DownloadResult
            {
                ContentType = response.ContentType,
                FileName = GetFilename(response, url),
                Data = GetData(response)
            };
        }

        /// <summary>
        /// Copies the response stream into memory in 16 KB chunks until Read returns 0, then
        /// returns the collected bytes.
        /// </summary>
        private byte[] GetData(System.Net.WebResponse response)
        {
            var memoryStream = new System.IO.MemoryStream();
            var stream = response.GetResponseStream();
            var buffer = new byte[16 * 1024];
            int read;
        
            while ((read = stream!.Read(buffer, 0, buffer.Length)) > 0)
            {
                memoryStream.Write(buffer, 0, read);
            }

            return memoryStream.ToArray();
        }

        /// <summary>
        /// When a Content-Disposition header exists (matched case-insensitively), the attachment
        /// prefix and quotes are removed, so attachment; filename="a.pdf" gives a.pdf. Otherwise
        /// the last URL segment is used, so a path ending /files/report.pdf gives report.pdf.
        /// </summary>
        private string GetFilename(System.Net.WebResponse response, string url)
        {
            if (response.Headers.AllKeys.Any(x => x.Equals("Content-Disposition", StringComparison.CurrentCultureIgnoreCase)))
            {
                return response.Headers["Content-Disposition"].Replace("attachment; filename=", string.Empty).Replace("\"", string.Empty);
            }
        
            return new Uri(url).Segments.Last();
        }
        
        public class DownloadResult
        {
            public string? ContentType { get; set; }
            public string? FileName { get; set; }
            public byte[]? Data { get; set; }
        }
    }
}

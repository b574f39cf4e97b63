/*
 * Adds a WebClient extension that sends a set of files as one multipart/form-data POST and returns
 * the raw response body. It builds a separate WebRequest and copies only the client's headers onto
 * it. It writes one part per UploadFile, copying each stream from its current position, and then
 * reads the whole response into memory.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;

namespace ZalsaLio.ValbeTra.IntegrationHelper.Extensions.Webclient
{

    static public class WebClientExtension
    {
        public static byte[] UploadFiles(this WebClient webclient, string url, IEnumerable<UploadFile> files)
        {
            var request = WebRequest.Create(url);
            request.Method = "POST";
            foreach (var key in webclient.Headers.AllKeys)
            {
                request.Headers.Add(key, webclient.Headers[key]);
            }

            // The boundary is the current tick count in hex behind a run of dashes, so it varies
            // per call; for example, 255 ticks would give "ff".
            var boundary = $"---------------------------{DateTime.Now.Ticks.ToString("x", NumberFormatInfo.InvariantInfo)}";
            request.ContentType = $"multipart/form-data; boundary={boundary}";

            // Delimiter lines inside the body use the boundary with a leading "--"; every line ends in CRLF, as multipart
            // requires (Environment.NewLine is LF under Mono).
            boundary = "--" + boundary;
            using (var requestStream = request.GetRequestStream())
            {
                foreach (var file in files)
                {
                    var line = Encoding.ASCII.GetBytes(boundary + "\r\n");
                    requestStream.Write(line, 0, line.Length);

                    // Every part uses the same field name, "files", so only the filename, UTF-8
                    // encoded, tells the parts apart.
                    line = Encoding.UTF8.GetBytes($"Content-Disposition: form-data; name=\"files\"; filename=\"{file.Filename}\"\r\n");
                    requestStream.Write(line, 0, line.Length);

                    line = Encoding.ASCII.GetBytes($"Content-Type: {file.ContentType}\r\n\r\n");
                    requestStream.Write(line, 0, line.Length);

                    file.Stream.CopyTo(requestStream);

                    line = Encoding.ASCII.GetBytes("\r\n");
                    requestStream.Write(line, 0, line.Length);
                }

                // The closing delimiter ends with "--"; with no files, the body consists of this
                // line alone.
                var closingLine = Encoding.ASCII.GetBytes($"{boundary}--");
                requestStream.Write(closingLine, 0, closingLine.Length);
            }

            using (var response = request.GetResponse())
            using (var responseStream = response.GetResponseStream())
            using (var memoryStream = new MemoryStream())
            {
                responseStream.CopyTo(memoryStream);
                return memoryStream.ToArray();
            }
        }
    }
}

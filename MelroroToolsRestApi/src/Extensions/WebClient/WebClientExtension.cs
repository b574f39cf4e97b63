/*
 * Sends files as a multipart/form-data POST built on a raw WebRequest. Headers set on the
 * WebClient are copied onto that request. The form fields go into the URL query string rather than
 * the body. Each file becomes one part, and parts are separated by a generated boundary. The
 * response body is returned as bytes for the caller to decode.
 */
using Melroro.Tools.RestApi.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

namespace Melroro.Tools.RestApi.Extensions.WebClient
{
    public static class WebClientExtension
    {
        public static byte[] UploadFiles(this System.Net.WebClient webclient, string url, IEnumerable<IUploadFile> files, NameValueCollection formData)
        {
            // Only values are URL-encoded, not keys; for example a field a="x y" becomes "a=x+y".
            // An empty collection leaves the URL ending in a bare "?".
            var queryString = string.Join("&", formData.AllKeys.Select(a => a + "=" + WebUtility.UrlEncode(formData[a])));

            var request = WebRequest.Create(url + "?" + queryString);
            request.Method = "POST";

            // Headers are the only WebClient state read in this method.
            foreach (var header in webclient.Headers.AllKeys)
            {
                request.Headers.Add(header, webclient.Headers[header]);
            }
            // The boundary is a run of dashes plus the current tick count in hex, which makes a
            // clash with file content unlikely.
            string boundary = "---------------------------" + DateTime.Now.Ticks.ToString("x", NumberFormatInfo.InvariantInfo);
            request.ContentType = "multipart/form-data; boundary=" + boundary;
            // Delimiter lines in the body carry two more leading dashes than the boundary declared
            // in Content-Type, as the multipart format requires.
            boundary = "--" + boundary;

            using (var requestStream = request.GetRequestStream())
            {
                foreach (var postFile in files)
                {
                    byte[] boundarybytes = Encoding.ASCII.GetBytes(boundary + "\r\n");
                    requestStream.Write(boundarybytes, 0, boundarybytes.Length);

                    // Name and filename are inserted unescaped and encoded as UTF-8. The blank
                    // line written after Content-Type ends the part headers, and the raw bytes
                    // follow.
                    string headerTemplate = string.Format("Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\"{2}", postFile.FormName, postFile.Filename, "\r\n");
                    byte[] headerbytes = Encoding.UTF8.GetBytes(headerTemplate);
                    requestStream.Write(headerbytes, 0, headerbytes.Length);

                    headerTemplate = string.Format("Content-Type: {0}{1}{1}", postFile.ContentType, "\r\n");
                    headerbytes = Encoding.ASCII.GetBytes(headerTemplate);
                    requestStream.Write(headerbytes, 0, headerbytes.Length);

                    postFile.Stream.CopyTo(requestStream);

                    byte[] endfileBytes = Encoding.ASCII.GetBytes("\r\n");
                    requestStream.Write(endfileBytes, 0, endfileBytes.Length);
                }
                // The closing delimiter ends with "--". With no files, the body is just this line.
                byte[] closingBytes = Encoding.ASCII.GetBytes(boundary + "--");
                requestStream.Write(closingBytes, 0, closingBytes.Length);
            }

            // GetResponse throws WebException on error statuses, and RestApiCaller wraps that in
            // RequestException.
            using (var response = request.GetResponse())
            {
                using (var stream = response.GetResponseStream())
                {
                    using (var ms = new MemoryStream())
                    {
                        stream.CopyTo(ms);
                        return ms.ToArray();
                    }
                }
            }
        }
    }
}

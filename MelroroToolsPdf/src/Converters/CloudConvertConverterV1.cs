/*
 * Converts a file to PDF in one call: the key, the base64 file and the formats go in a JSON body,
 * and the reply bytes are returned as the PDF.
 */
using Melroro.Tools.Pdf.Interfaces;
using Newtonsoft.Json;
using System.IO;

namespace Melroro.Tools.Pdf.Converters
{
    /// <summary>
    /// CloudConvert API v1: posts the file as base64 to {endpoint}/convert, waits, and gets the
    /// PDF back in the reply.
    /// </summary>
    public class CloudConvertConverterV1 : IConverter
    {
        private readonly string _endpoint;
        private readonly string _apiKey;

        public CloudConvertConverterV1(string endpoint, string apiKey)
        {
            _endpoint = endpoint;
            _apiKey = apiKey;
        }

        public byte[] Convert(byte[] data, string filename)
        {
            // The input format is the extension without its dot, e.g. "x.docx" gives "docx"; a
            // name without an extension gives an empty format.
            var inputformat = Path.GetExtension(filename).TrimStart('.');
            var json = JsonConvert.SerializeObject(new
            {
                apikey = _apiKey, inputformat, outputformat = "pdf", input = "base64",
                file = System.Convert.ToBase64String(data), filename, wait = true, download = true
            });
            // A separate description, without the key or the file content, is passed along for
            // error reports.
            var requestData = JsonConvert.SerializeObject(new { filename, inputformat, outputformat = "pdf" });
            return CloudConvertHttp.Send("POST", _endpoint + "/convert", json, null, requestData);
        }
    }
}

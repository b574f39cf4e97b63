/*
 * Builds a three-task CloudConvert job in which each task names the one before it as its input. It
 * runs the job through CloudConvertV2Api and fetches the converted file from the export task's
 * first URL.
 */
using Melroro.Tools.Pdf.Exceptions;
using Melroro.Tools.Pdf.Interfaces;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Melroro.Tools.Pdf.Converters
{
    /// <summary>
    /// Runs an import/base64 → convert (pdf) → export/url job and downloads the exported file.
    /// </summary>
    public class CloudConvertConverterV2 : IConverter
    {
        private readonly CloudConvertV2Api _api;

        public CloudConvertConverterV2(CloudConvertV2Api api)
        {
            _api = api;
        }

        public byte[] Convert(byte[] data, string filename)
        {
            var inputformat = Path.GetExtension(filename).TrimStart('.');
            var requestData = JsonConvert.SerializeObject(new { filename, inputformat, outputformat = "pdf" });
            // The task names matter: convert reads from "import", export reads from "convert", and
            // the result is looked up below by the name "export".
            var tasks = new Dictionary<string, object>
            {
                ["import"] = new { operation = "import/base64", file = System.Convert.ToBase64String(data), filename },
                ["convert"] = new { operation = "convert", input = "import", input_format = inputformat, output_format = "pdf" },
                ["export"] = new { operation = "export/url", input = "convert" }
            };
            var job = _api.RunJob(tasks, requestData);
            // The null-conditional chain lets a reply that lacks the export task, its files or a
            // url end in a null url.
            var export = job["tasks"]?.FirstOrDefault(x => (string)x["name"] == "export");
            var url = (string)export?["result"]?["files"]?.FirstOrDefault()?["url"];
            // A job counts as good only if its status is "finished" and an export URL was found.
            // Otherwise the message of the first task in error, if any, goes into the exception.
            if ((string)job["status"] != "finished" || url == null)
            {
                var failed = job["tasks"]?.FirstOrDefault(x => (string)x["status"] == "error");
                throw new CloudConvertFailedException($"CloudConvert job {job["id"]} ended {job["status"]}: {failed?["message"]}", requestData);
            }
            // The download carries no bearer token; requestData goes along only for error reports.
            return _api.Download(url, requestData);
        }
    }
}

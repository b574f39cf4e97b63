using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Text;

namespace Melroro.Tools.Pdf.Converters
{
    /// <summary>
    /// CloudConvert API v2: jobs are created on apiUrl and awaited on syncApiUrl, which answers
    /// once the job has ended.
    /// </summary>
    public class CloudConvertV2Api
    {
        private readonly string _apiKey;
        private readonly string _apiUrl;
        private readonly string _syncApiUrl;

        public CloudConvertV2Api(string apiKey, string apiUrl, string syncApiUrl)
        {
            _apiKey = apiKey;
            _apiUrl = apiUrl;
            _syncApiUrl = syncApiUrl;
        }

        /// <summary>
        /// Creates a job of the given tasks, waits for it and returns the ended job ("data").
        /// </summary>
        public JObject RunJob(object tasks, string requestData)
        {
            var created = Read(CloudConvertHttp.Send("POST", _apiUrl + "/jobs", JsonConvert.SerializeObject(new { tasks }), _apiKey, requestData));
            return Read(CloudConvertHttp.Send("GET", _syncApiUrl + "/jobs/" + created["id"], null, _apiKey, requestData));
        }

        public byte[] Download(string url, string requestData)
        {
            return CloudConvertHttp.Send("GET", url, null, null, requestData);
        }

        private static JObject Read(byte[] reply)
        {
            return (JObject)JObject.Parse(Encoding.UTF8.GetString(reply))["data"];
        }
    }
}

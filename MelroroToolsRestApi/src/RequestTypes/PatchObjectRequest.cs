/*
 * PATCH request that sends an object as JSON, with JSON headers, default credentials, a chosen
 * encoding and the configured authorization.
 */
using System.Net;
using System.Text;
using System.Text.Json;
using Melroro.Tools.RestApi.Interfaces;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class PatchObjectRequest : BaseRequest, IPatchRequest
    {
        private readonly object _data;
        private readonly Encoding _encoding;
        public string PatchData => GetPatchData();

        public PatchObjectRequest(string endpoint, IAuthorization authorization, object data = null, Encoding encoding = null)
            : base(endpoint, authorization)
        {
            _data = data;
            // Defaults to UTF-8, the encoding WebClient uses for the body string.
            _encoding = encoding ?? Encoding.UTF8;
        }

        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();

            // Default credentials go out only if the server challenges for them.
            wc.UseDefaultCredentials = true;
            wc.Headers.Add(HttpRequestHeader.ContentType, "application/json");
            wc.Headers.Add(HttpRequestHeader.Accept, "application/json");

            wc.Encoding = _encoding;
            Authorization?.SetAuthorizationToRequest(wc);
            return wc;
        }

        /// <summary>
        /// Serialized anew on each read of PatchData, with property names as declared. Null data
        /// sends "{}".
        /// </summary>
        private string GetPatchData()
        {
            if (_data == null)
            {
                return "{}";
            }

            return JsonSerializer.Serialize(_data);
        }
    }
}

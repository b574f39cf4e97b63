/*
 * PUT request that sends an object as JSON, with JSON headers, default credentials, a chosen
 * encoding and the configured authorization.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;
using System.Text;
using System.Text.Json;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class PutObjectRequest : BaseRequest, IPutRequest
    {
        private readonly object _data;
        private readonly Encoding _encoding;
        public string PutData => GetPutData();

        public PutObjectRequest(string endpoint, IAuthorization authorization, object data = null, Encoding encoding = null)
            : base(endpoint, authorization)
        {
            _data = data;
            // Defaults to UTF-8, which WebClient applies when it encodes PutData.
            _encoding = encoding ?? Encoding.UTF8;
        }

        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();

            wc.UseDefaultCredentials = true;
            wc.Headers.Add(HttpRequestHeader.ContentType, "application/json");
            wc.Headers.Add(HttpRequestHeader.Accept, "application/json");

            wc.Encoding = _encoding;
            Authorization?.SetAuthorizationToRequest(wc);
            return wc;
        }

        /// <summary>
        /// Serialized on each read of PutData, so the object's current state is sent. Null data
        /// gives the empty object "{}".
        /// </summary>
        private string GetPutData()
        {
            if (_data == null)
            {
                return "{}";
            }

            return JsonSerializer.Serialize(_data);
        }
    }
}

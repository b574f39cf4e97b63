/*
 * POST request that sends an object as JSON, with JSON headers, a chosen encoding and the
 * configured authorization. Default credentials are not enabled.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;
using System.Text;
using System.Text.Json;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class PostObjectRequest : BaseRequest, IPostRequest
    {
        private readonly object _data;
        private readonly Encoding _encoding;
        public string PostData => GetPostData();

        public PostObjectRequest(string endpoint, IAuthorization authorization, object data = null, Encoding encoding = null)
            : base(endpoint, authorization)
        {
            _data = data;
            // Defaults to UTF-8; WebClient encodes the body string with it.
            _encoding = encoding ?? Encoding.UTF8;
        }

        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();

            wc.Headers.Add(HttpRequestHeader.ContentType, "application/json");
            wc.Headers.Add(HttpRequestHeader.Accept, "application/json");
            wc.Encoding = _encoding;
            Authorization?.SetAuthorizationToRequest(wc);
            return wc;
        }

        /// <summary>
        /// Serialized on each read of PostData, so later changes to the object are reflected. Null
        /// data sends "{}".
        /// </summary>
        private string GetPostData()
        {
            if (_data == null)
            {
                return "{}";
            }
            return JsonSerializer.Serialize(_data);
        }
    }
}

/*
 * Authentication request that sends any object as a JSON body, with JSON content and accept
 * headers and a chosen text encoding. No authorization strategy is applied to its client.
 */
using System.Net;
using System.Text;
using System.Text.Json;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Interfaces;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class AuthenticateJsonRequest : BaseRequest, IAuthenticateRequest
    {
        private readonly object _data;
        private readonly Encoding _encoding;
        public string AuthentcationData => GetAuthentcationData();

        public AuthenticateJsonRequest(string endpoint, object data = null, Encoding encoding = null) : base(endpoint, new EmptyAuthorization())
        {
            _data = data;
            // Defaults to UTF-8. WebClient uses this encoding to turn the body string into bytes.
            _encoding = encoding ?? Encoding.UTF8;
        }

        public override WebClient CreateWebClient()
        {
            return new WebClient
            {
                Headers =
                {
                    {HttpRequestHeader.ContentType, "application/json"},
                    {HttpRequestHeader.Accept, "application/json"},
                },
                Encoding = _encoding
            };
        }

        /// <summary>
        /// Recomputed on each read of AuthentcationData. Null data gives the empty JSON object
        /// "{}".
        /// </summary>
        private string GetAuthentcationData()
        {
            if (_data == null)
            {
                return "{}";
            }

            return JsonSerializer.Serialize(_data);
        }
    }
}

/*
 * Builds the PUT request that asks the server to create a default errand value. The body is always
 * a form-encoded pair with an empty value and an empty searchableValue, and the web client is set
 * up to match that body and to expect JSON back.
 */
using Melroro.Tools.RestApi.Interfaces;
using Melroro.Tools.RestApi.RequestTypes;
using System.Net;
using System.Text;

namespace ZalsaLio.ExternalSync.Pythagoras.Api
{
    public class PutErrandValueTypeValueRequest : BaseRequest, IPutRequest
    {
        private readonly Encoding _encoding;

        private static string GetPutData()
        {
            return "value=&searchableValue=";
        }

        public string PutData => GetPutData();

        public PutErrandValueTypeValueRequest(string endpoint, IAuthorization authorization, Encoding encoding = null)
            : base(endpoint, authorization)
        {
            // Without an encoding argument, the body is sent as UTF-8.
            _encoding = encoding ?? Encoding.UTF8;
        }

        public override WebClient CreateWebClient()
        {
            var webClient = new WebClient
            {
                UseDefaultCredentials = true
            };
            webClient.Headers.Add(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded");
            webClient.Headers.Add(HttpRequestHeader.Accept, "application/json");
            webClient.Encoding = _encoding;

            // A null authorization leaves the request without an auth header.
            Authorization?.SetAuthorizationToRequest(webClient);

            return webClient;
        }
    }
}

/*
 * POST request that sends a caller-supplied string unchanged, labelled as JSON, with default
 * credentials enabled.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class PostStringRequest : BaseRequest, IPostRequest
    {
        public string PostData { get; }

        public PostStringRequest(string endpoint, IAuthorization authorization, string data)
            : base(endpoint, authorization)
        {
            PostData = data;
        }

        /// <summary>
        /// Encoding is left at WebClient's default, and that default is what turns PostData into
        /// bytes.
        /// </summary>
        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();

            wc.UseDefaultCredentials = true;
            wc.Headers.Add(HttpRequestHeader.ContentType, "application/json");
            wc.Headers.Add(HttpRequestHeader.Accept, "application/json");
            Authorization?.SetAuthorizationToRequest(wc);
            return wc;
        }
    }
}

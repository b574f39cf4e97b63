/*
 * DELETE request whose client carries only UTF-8 encoding and the configured authorization. The
 * caller supplies the DELETE verb and an empty form body.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;
using System.Text;

namespace Melroro.Tools.RestApi.RequestTypes
{
    /// <summary>
    /// A new client is built on each call, so authorization is applied to that fresh instance every
    /// time.
    /// </summary>
    public class DeleteRequest : BaseRequest, IDeleteRequest
    {
        public DeleteRequest(string endpoint, IAuthorization authorization)
            : base(endpoint, authorization)
        {
        }

        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();

            wc.Encoding = Encoding.UTF8;
            Authorization?.SetAuthorizationToRequest(wc);
            return wc;
        }
    }
}

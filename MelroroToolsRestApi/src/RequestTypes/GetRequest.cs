/*
 * Plain GET request: a UTF-8 WebClient with the authorization applied and no query parameters
 * beyond any the authorization adds.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;
using System.Text;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class GetRequest : BaseRequest, IGetRequest
    {
        public GetRequest(string endpoint, IAuthorization authorization)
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

/*
 * GET request that copies a NameValueCollection into the WebClient's query string.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Collections.Specialized;
using System.Net;
using System.Text;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class GetRequestByNameValueCollection : BaseRequest, IGetRequest
    {
        private readonly NameValueCollection _reqparm;
        public GetRequestByNameValueCollection(string endpoint, IAuthorization authorization, NameValueCollection data)
            : base(endpoint, authorization)
        {
            _reqparm = data;
        }

        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();

            wc.Encoding = Encoding.UTF8;
            Authorization?.SetAuthorizationToRequest(wc);
            // A key with several values reaches the URL as one comma-joined value, because the
            // indexer returns "a,b". A null collection throws here.
            foreach (var key in _reqparm.AllKeys)
            {
                wc.QueryString.Add(key, _reqparm[key]);
            }

            return wc;
        }
    }
}

/*
 * POST request that sends a NameValueCollection as a form-urlencoded body, encoded as UTF-8.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Text;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class PostRequestByNameValueCollection : BaseRequest, IPostRequest
    {
        private readonly NameValueCollection _data;
        public string PostData => GetPostData();

        public PostRequestByNameValueCollection(string endpoint, IAuthorization authorization, NameValueCollection data)
            : base(endpoint, authorization)
        {
            _data = data;
        }

        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();
            wc.Encoding = Encoding.UTF8;
            // This content type matches the key=value&... format that GetPostData produces.
            wc.Headers.Add(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded");
            Authorization?.SetAuthorizationToRequest(wc);
            return wc;
        }

        /// <summary>
        /// Values are URL-encoded, keys are not: q="a&amp;b" and n="1" give "q=a%26b&amp;n=1". A
        /// null collection throws when PostData is read.
        /// </summary>
        private string GetPostData()
        {
            return string.Join("&", _data.AllKeys.Select(a => a + "=" + WebUtility.UrlEncode(_data[a])));
        }
    }
}

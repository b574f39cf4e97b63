/*
 * GET request that turns an object's public properties into query parameters.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Linq;
using System.Net;
using System.Text;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class GetRequestByObject : BaseRequest, IGetRequest
    {
        private readonly object _data;
        public GetRequestByObject(string endpoint, IAuthorization authorization, object data)
            : base(endpoint, authorization)
        {
            _data = data;
        }

        public override WebClient CreateWebClient()
        {
            var client = new WebClient();

            client.Encoding = Encoding.UTF8;
            Authorization?.SetAuthorizationToRequest(client);
            // Each non-null property becomes name=ToString(), so new { page = 2, q = "x" } adds
            // page=2 and q=x. Values format under the current culture, and null data adds nothing.
            _data?.GetType().GetProperties().ToList().ForEach(pi =>
            {
                var value = pi.GetValue(_data, null);
                if (value != null)
                {
                    client.QueryString.Add(pi.Name, value.ToString());
                }
            });

            return client;
        }
    }
}

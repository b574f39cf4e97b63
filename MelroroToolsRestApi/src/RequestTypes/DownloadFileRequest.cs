/*
 * File-download request whose optional data object is flattened into query-string parameters on
 * the WebClient.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Linq;
using System.Net;
using System.Text;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class DownloadFileRequest : BaseRequest, IDownloadFileRequest
    {
        private readonly object _data;
        public DownloadFileRequest(string endpoint, IAuthorization authorization, object data = null)
            : base(endpoint, authorization)
        {
            _data = data;
        }

        public override WebClient CreateWebClient()
        {
            var client = new WebClient();

            client.Encoding = Encoding.UTF8;
            Authorization?.SetAuthorizationToRequest(client);
            // Reads the object's public instance properties, skips null values and formats the
            // rest with ToString. So new { id = 5, tag = (string)null } yields only id=5. Null
            // data adds nothing.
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

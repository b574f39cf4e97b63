/*
 * Adds one request header to each WebClient passed in. Its name and value are fixed at
 * construction.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;

namespace Melroro.Tools.RestApi.AuthorizationTypes
{
    public class CustomHeaderAuthorization : IAuthorization
    {
        private readonly string _header;
        private readonly string _value;

        public CustomHeaderAuthorization(string header, string value)
        {
            _header = header;
            _value = value;
        }

        public void SetAuthorizationToRequest(WebClient client)
        {
            // If the client already has this header, Add appends a second value instead of
            // replacing the first.
            client.Headers.Add(_header, _value);
        }
    }
}

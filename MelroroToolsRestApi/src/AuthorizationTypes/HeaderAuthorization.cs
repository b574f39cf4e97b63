/*
 * Sets the standard Authorization header to the token type, a space, then the token.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;

namespace Melroro.Tools.RestApi.AuthorizationTypes
{
    public class HeaderAuthorization : IAuthorization
    {
        private readonly string _tokenType;
        private readonly string _accessToken;

        public HeaderAuthorization(string tokenType, string accessToken)
        {
            _tokenType = tokenType;
            _accessToken = accessToken;
        }

        public void SetAuthorizationToRequest(WebClient client)
        {
            // For example, tokenType "Bearer" and token "abc" give the header value "Bearer abc".
            client.Headers.Add(HttpRequestHeader.Authorization, $"{_tokenType} {_accessToken}");
        }
    }
}

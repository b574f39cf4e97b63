/*
 * Passes a credential as one query-string pair, which WebClient appends to the request URL it
 * builds.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;

namespace Melroro.Tools.RestApi.AuthorizationTypes
{
    public class QueryStringAuthorization : IAuthorization
    {
        private readonly string _value;
        private readonly string _key;

        public QueryStringAuthorization(string key, string value)
        {
            _key = key;
            _value = value;
        }

        public void SetAuthorizationToRequest(WebClient client)
        {
            // The pair goes into QueryString, not Headers, so it travels in the URL rather than in
            // a header.
            client.QueryString.Add(_key, _value);
        }
    }
}

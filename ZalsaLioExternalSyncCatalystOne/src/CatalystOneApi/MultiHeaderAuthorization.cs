/*
 * Adds every stored header pair to a WebClient before a request, serving as the rest-API tooling's
 * authorization hook. The dictionary is kept by reference, so changes made to it later show up in
 * later requests.
 */
using System.Collections.Generic;
using System.Net;
using Melroro.Tools.RestApi.Interfaces;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi
{
    public class MultiHeaderAuthorization : IAuthorization
    {
        private readonly IDictionary<string,string> _headers;

        public MultiHeaderAuthorization(IDictionary<string,string> headers)
        {
            _headers = headers;
        }

        public void SetAuthorizationToRequest(WebClient client)
        {
            foreach (var keyValuePair in _headers)
            {
                client.Headers.Add(keyValuePair.Key,keyValuePair.Value);
            }
        }
    }
}

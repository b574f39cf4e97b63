/*
 * Leaves the WebClient untouched, for requests that send no credentials.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;

namespace Melroro.Tools.RestApi.AuthorizationTypes
{
    public class EmptyAuthorization : IAuthorization
    {
        public void SetAuthorizationToRequest(WebClient client)
        {

        }
    }
}

/*
 * Strategy that attaches credentials to a WebClient before it sends.
 */
using System.Net;

namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IAuthorization
    {
        void SetAuthorizationToRequest(WebClient client);
    }
}

/*
 * An endpoint path, plus a factory that returns a configured WebClient for each call.
 */
using System.Net;

namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IRequest
    {
        string Endpoint { get; }
        WebClient CreateWebClient();
    }
}

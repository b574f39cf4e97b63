/*
 * Declares a client exposing a work-order endpoint, and a hook that applies authentication to
 * outgoing HTTP request messages.
 */
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;
using System.Net.Http;


namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core
{
    public interface IValbeTraClient
    {
        IWorkorderEndpoint Workorder { get; }
    }

    public interface IMelroroAuthentication
    {
        void SetAuthenticaton(HttpRequestMessage message);
    }
}

/*
 * Common base storing the endpoint path and the authorization strategy that concrete requests
 * apply when they build a WebClient.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Net;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public abstract class BaseRequest : IRequest
    {
        public string Endpoint { get; }
        /// <summary>
        /// May be null; subclasses call it through ?. so that null means no credentials.
        /// </summary>
        protected IAuthorization Authorization;

        protected BaseRequest(string endpoint, IAuthorization authorization)
        {
            Endpoint = endpoint;
            Authorization = authorization;
        }

        public abstract WebClient CreateWebClient();
    }
}

using System;
using System.Net;

namespace ZalsaLio.ExternalSync.Planon.ApiClient
{
    /// <summary>
    /// A Planon answer other than 2xx; ApiResponseMessage holds the body it sent.
    /// </summary>
    [Serializable]
    public class PlanonApiException : Exception
    {
        public HttpStatusCode StatusCode { get; }
        public string ApiResponseMessage { get; }

        public PlanonApiException(Uri url, HttpStatusCode statusCode, string apiResponseMessage)
            : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {(int)statusCode} {statusCode}.")
        {
            StatusCode = statusCode;
            ApiResponseMessage = apiResponseMessage;
        }
    }
}

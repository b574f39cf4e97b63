/*
 * Exception for failed KlarPris calls. Its message names the URL only up to the path, which leaves
 * out the apikey and token query values, followed by the response status code and reason phrase.
 * The three-argument constructor also keeps the underlying exception as InnerException.
 */
using System;
using System.Net.Http;

namespace ZalsaLio.ExternalSync.KlarPris.ApiClient
{
    [Serializable]
    public class KlarPrisApiException : Exception
    {
        public KlarPrisApiException(Uri url, HttpResponseMessage response, Exception ex)
            : base(string.Format("Error occurred when trying to reach {0}. Response: {1} {2}.", url.GetLeftPart(UriPartial.Path),
                response.StatusCode, response.ReasonPhrase), ex)
        {
        }

        public KlarPrisApiException(Uri url, HttpResponseMessage response)
            : base(string.Format("Error occurred when trying to reach {0}. Response: {1} {2}.", url.GetLeftPart(UriPartial.Path),
                response.StatusCode, response.ReasonPhrase))
        {
        }
    }
}

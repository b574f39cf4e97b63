/*
 * Exception raised by the API client for failed or unreachable requests. Each constructor writes
 * the target URL into the message. Depending on the overload, it also appends the response's
 * status code and reason phrase, the sent data and the response body, and it can keep an inner
 * exception. Every shape comes in a Uri form, which prints AbsoluteUri, and a string form, which
 * prints the text as given.
 */
using System;
using System.Net.Http;

namespace ZalsaLio.ExternalSync.BL.ApiClient
{
    /// <summary>
    /// Marked serializable so instances can be serialized like other Exception types.
    /// </summary>
    [Serializable]
    public class BjornLundenApiException : Exception
    {
        /// <summary>
        /// url must not be null, because its AbsoluteUri is read while the base message is built.
        /// </summary>
        public BjornLundenApiException(Uri url, Exception ex)
            : base($"Error occurred when trying to reach {url.AbsoluteUri}.", ex)
        {

        }

        public BjornLundenApiException(Uri url, HttpResponseMessage response, Exception ex)
            : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}.", ex)
        {
        }

        /// <summary>
        /// A 404 response gives a message ending "Response: NotFound Not Found.", which is the
        /// status enum name followed by the server's reason phrase.
        /// </summary>
        public BjornLundenApiException(Uri url, HttpResponseMessage response)
            : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}.")
        {
        }

        public BjornLundenApiException(Uri url, HttpResponseMessage response, string sentData)
            : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}. Sent data: {sentData}.")
        {
        }

        /// <summary>
        /// Response data is appended last without a closing full stop, so the body ends the message
        /// as it stands.
        /// </summary>
        public BjornLundenApiException(Uri url, HttpResponseMessage response, string sentData, string responseData)
            : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}. Sent data: {sentData}. Response data: {responseData}")
        {
        }


        /// <summary>
        /// A null url prints as empty text here, unlike in the Uri overloads.
        /// </summary>
        public BjornLundenApiException(string url, Exception ex)
            : base($"Error occurred when trying to reach {url}.", ex)
        {

        }

        /// <summary>
        /// response must not be null, since StatusCode and ReasonPhrase are read from it for the
        /// message.
        /// </summary>
        public BjornLundenApiException(string url, HttpResponseMessage response, Exception ex)
            : base($"Error occurred when trying to reach {url}. Response: {response.StatusCode} {response.ReasonPhrase}.", ex)
        {
        }

        public BjornLundenApiException(string url, HttpResponseMessage response)
            : base($"Error occurred when trying to reach {url}. Response: {response.StatusCode} {response.ReasonPhrase}.")
        {
        }

        public BjornLundenApiException(string url, HttpResponseMessage response, string sentData)
            : base($"Error occurred when trying to reach {url}. Response: {response.StatusCode} {response.ReasonPhrase}. Sent data: {sentData}.")
        {
        }

        public BjornLundenApiException(string url, HttpResponseMessage response, string sentData, string responseData)
            : base($"Error occurred when trying to reach {url}. Response: {response.StatusCode} {response.ReasonPhrase}. Sent data: {sentData}. Response data: {responseData}")
        {
        }
    }
}

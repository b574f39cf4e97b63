/*
 * Describes a failed API call, and every message names the absolute URI. The constructors differ
 * in what they add: an inner exception, the response body, or the server's message with the sent
 * data. StatusCode is filled only by the two constructors that take a response without an inner
 * exception. ApiResponseMessage is filled only by the one that takes a separate status and
 * message.
 */
using System;
using System.Net;
using System.Net.Http;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient
{
    [Serializable]
    public class VismaNetApiException : Exception
    {
        public string ApiResponseMessage { get; private set; }
        public HttpStatusCode? StatusCode { get; private set; }

        /// <summary>
        /// The status shown comes from whatever response object the caller passed.
        /// </summary>
        public VismaNetApiException(Uri url, HttpResponseMessage response, Exception ex) : base(
            $"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}.", ex)
        {
        }
        public VismaNetApiException(Uri url, HttpResponseMessage response) : base(
            $"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}.")
        {
            StatusCode = response?.StatusCode;
        }

        public VismaNetApiException(Uri url, HttpResponseMessage response, string responseBody) : base(
            $"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}. Data: {responseBody}.")
        {
            StatusCode = response?.StatusCode;
        }

        /// <summary>
        /// statusCode appears only in the message text; StatusCode stays null.
        /// </summary>
        public VismaNetApiException(Uri url, HttpStatusCode statusCode, string response, string data) : base(
            $"Error occurred when trying to reach {url.AbsoluteUri}. Response: {statusCode} {response}. Sent data: {data}.")
        {
            ApiResponseMessage = response;
        }
    }
}

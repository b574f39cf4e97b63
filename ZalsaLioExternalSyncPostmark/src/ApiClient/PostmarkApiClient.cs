/*
 * Calls the Postmark REST API through a single HttpClient. The constructor sets the base address,
 * the timeout, a JSON Accept header and the server token header, so every call carries them. Each
 * public method builds a relative request and hands it to Send. Send throws HttpRequestException
 * with the status code and body on a non-2xx answer and otherwise deserializes the body into the
 * requested type.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Postmark.ApiClient.Models;

namespace ZalsaLio.ExternalSync.Postmark.ApiClient
{
    /// <summary>Client of the Postmark REST API (no Postmark package is served), over HttpClient and Json.NET.</summary>
    public class PostmarkApiClient
    {
        private readonly HttpClient _client;

        public PostmarkApiClient(string serverToken, string baseUrl, int timeoutSeconds)
        {
            // The base URL ends in exactly one slash, so relative paths such as "email" are
            // appended to its path instead of replacing the last segment.
            _client = new HttpClient { BaseAddress = new Uri(baseUrl.TrimEnd('/') + "/"), Timeout = TimeSpan.FromSeconds(timeoutSeconds) };
            _client.DefaultRequestHeaders.Add("Accept", "application/json");
            _client.DefaultRequestHeaders.Add("X-Postmark-Server-Token", serverToken);
        }

        public Task<PostmarkResponse> SendMessage(PostmarkMessage message) =>
            Send<PostmarkResponse>(new HttpRequestMessage(HttpMethod.Post, "email") { Content = new StringContent(JsonConvert.SerializeObject(message), Encoding.UTF8, "application/json") });

        /// <summary>
        /// The message id is escaped as a path segment; count and offset page through the opens.
        /// </summary>
        public Task<PostmarkOutboundOpenList> GetOutboundOpen(string messageId, int offset, int count) =>
            Send<PostmarkOutboundOpenList>(new HttpRequestMessage(HttpMethod.Get, $"messages/outbound/opens/{Uri.EscapeDataString(messageId)}?count={count}&offset={offset}"));

        /// <summary>
        /// Asks for up to 500 bounces for the message, starting at offset 0, in a single call.
        /// </summary>
        public Task<PostmarkBounces> GetBounces(string messageId) =>
            Send<PostmarkBounces>(new HttpRequestMessage(HttpMethod.Get, $"bounces?messageID={Uri.EscapeDataString(messageId)}&count=500&offset=0"));

        private async Task<T> Send<T>(HttpRequestMessage request)
        {
            // The response is disposed after its body is read, on both the success path and the
            // failure path.
            using (var response = await _client.SendAsync(request).ConfigureAwait(false))
            {
                var body = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException($"Postmark {(int)response.StatusCode}: {body}");
                }
                return JsonConvert.DeserializeObject<T>(body);
            }
        }
    }
}

/*
 * Wraps the supplier API's JSON calls around one private Send. Each public method turns the
 * endpoint into an absolute URI and passes it to Send with an optional body. Send opens a freshly
 * authenticated HttpClient, adds the configured headers, and returns the raw answer text on a 2xx
 * status; on any other status it logs the answer and throws PlanonApiException. Get and Post
 * deserialize that text with Json.NET, while Put and UploadFile discard it. The instance holds no
 * state beyond its three constructor arguments.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.ExternalSync.Planon.Export.File;

namespace ZalsaLio.ExternalSync.Planon.ApiClient
{
    /// <summary>
    /// Sends JSON to the Planon supplier API at the endpoint's URL, with the configuration's
    /// authentication and the given headers (subscription and Planon keys) on every request.
    /// </summary>
    public class PlanonApiClient : IPlanonApiClient
    {
        private readonly IAuthenticationConfiguration _configuration;
        /// <summary>
        /// Each pair is added to every request as given; a header the request headers refuse is
        /// dropped without an error.
        /// </summary>
        private readonly IDictionary<string, string> _headers;
        private readonly ILogger<PlanonApiClient> _logger;

        public PlanonApiClient(IAuthenticationConfiguration configuration, IDictionary<string, string> headers, ILogger<PlanonApiClient> logger)
        {
            _configuration = configuration;
            _headers = headers;
            _logger = logger;
        }

        public async Task<TResponse> Get<TResponse>(Endpoint endpoint) =>
            JsonConvert.DeserializeObject<TResponse>(await Send(HttpMethod.Get, endpoint.AbsoluteUri, null));

        public async Task<TResponse> Post<TRequest, TResponse>(Endpoint endpoint, TRequest request) =>
            JsonConvert.DeserializeObject<TResponse>(await Send(HttpMethod.Post, endpoint.AbsoluteUri, request));

        public Task Put<TRequest>(Endpoint endpoint, TRequest request) => Send(HttpMethod.Put, endpoint.AbsoluteUri, request);

        /// <summary>
        /// Adds the file to the order's attachments; a failure throws like the other calls.
        /// </summary>
        public async Task<bool> UploadFile(Endpoint endpoint, ExportFileRequest file)
        {
            // The attachments segment is appended to the endpoint's URI as text, so the request
            // goes to the order's own URL plus that segment. The method returns true because Send
            // throws before this point on any failure.
            await Send(HttpMethod.Post, new Uri(endpoint.AbsoluteUri + "/attachments"), file);
            return true;
        }

        private async Task<string> Send(HttpMethod method, Uri url, object body)
        {
            // A new client is authenticated by the configuration's AuthenticationMethod for every
            // call. It is disposed together with the request when Send returns or throws.
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            using (var request = new HttpRequestMessage(method, url))
            {
                foreach (var header in _headers)
                    request.Headers.TryAddWithoutValidation(header.Key, header.Value);
                // Get passes null, so its request carries no content and no content type.
                if (body != null)
                    request.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");

                var response = await client.SendAsync(request);
                // The body is read before the status check so the failure path can log it and
                // carry it in the exception.
                var content = await response.Content.ReadAsStringAsync();
                if (response.IsSuccessStatusCode)
                    return content;

                _logger.LogError("Planon answered {StatusCode} to {Method} {Url}: {Response}", (int)response.StatusCode, method, url, content);
                throw new PlanonApiException(url, response.StatusCode, content);
            }
        }
    }
}

/*
 * Fetches customer records from a paged JSON HTTP API. GetCustomers calls GetPages, which builds
 * each page's URL from the configured base Url and loops over continuation tokens. Each page goes
 * through GetJson, which authenticates the shared HttpClient before sending, checks the status
 * code and deserialises the body with Newtonsoft.Json.
 */
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.PrilaTra.Api.Authentication;
using ZalsaLio.ExternalSync.PrilaTra.Api.Models;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient
{
    /// <summary>
    /// Abstraction over the customer API, so the sync can be built against any implementation.
    /// </summary>
    public interface IPrilaTraApiClient
    {
        Task<List<CustomerModel>> GetCustomers(DateTime? ModifiedSince = null);
    }

    public class PrilaTraApiClient : IPrilaTraApiClient
    {
        private readonly HttpClient _httpClient;
        private readonly IAuthenticationConfiguration _configuration;

        public PrilaTraApiClient(HttpClient client, IAuthenticationConfiguration configuration)
        {
            _httpClient = client;
            _configuration = configuration;
        }

        public async Task<List<CustomerModel>> GetCustomers(DateTime? ModifiedSince = null)
        {
            // An empty relative path sends the request to the trimmed base Url plus a single
            // trailing slash.
            return await GetPages<CustomerModel>("");
        }

        /// <summary>
        /// Reads every page of url (relative to the configured Url): each page's Items, then the
        /// next page by its ContinuationToken until a page gives none. Never returns null.
        /// </summary>
        private async Task<List<T>> GetPages<T>(string url)
        {
            var items = new List<T>();
            string continuationToken = null;
            do
            {
                // Trimming first keeps a base Url that already ends in a slash from producing a
                // double slash before url.
                var pageUrl = _configuration.Url.TrimEnd('/') + "/" + url;
                // The first pass has no token, so the first request carries no continuationToken
                // parameter.
                if (!string.IsNullOrEmpty(continuationToken))
                    pageUrl += (pageUrl.Contains("?") ? "&" : "?") + "continuationToken=" + Uri.EscapeDataString(continuationToken);
                var page = await GetJson<PagedResponse<T>>(new HttpRequestMessage(HttpMethod.Get, pageUrl), CancellationToken.None);
                // A body that deserialises to null adds no items and yields no token, so the loop
                // ends.
                items.AddRange(page?.Items ?? new List<T>());
                continuationToken = page?.ContinuationToken;
            } while (!string.IsNullOrEmpty(continuationToken));
            return items;
        }

        private async Task<T> GetJson<T>(HttpRequestMessage request, CancellationToken cancellationToken) {
            try
            {
                // Authenticate runs on every request, and the client it returns is the one that
                // sends.
                var client = await _configuration.AuthenticationMethod.Authenticate(_httpClient);
                var response = await client.SendAsync(request, cancellationToken);
                response.EnsureSuccessStatusCode();
                return JsonConvert.DeserializeObject<T>(await response.Content.ReadAsStringAsync());
            }
            catch (Exception ex)
            {
                // Failures here, including non-success status codes, all reach the caller as one
                // HttpRequestException, with the original error kept as its inner exception.
                throw new HttpRequestException($"PrilaTra: {request.Method} {request.RequestUri} failed: {ex.Message}", ex);
            }        
        }
    }
}

/*
 * Sends JSON requests to the API and wraps every answer in ApiResponse. Both Create factories
 * configure an HttpClient from the factory and pass a base URI and key to the constructor; the
 * second factory first asks an admin service for the system's base URL. Endpoint groups are
 * exposed as properties that wrap this same client. Every request gets an absolute URL from
 * BuildUrl. Every request except GetFile then goes through SendRequestAsync, which adds the
 * API-KEY header, logs failures and turns exceptions into failed responses.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.Configuration;
using Melroro.ApiClient.Api;
using Melroro.ApiClient.Api.Entities.ObjectItem;
using Melroro.ApiClient.Api.Entities.Sync;
using Melroro.ApiClient.Api.Entities.TimeReport;
using Melroro.ApiClient.Api.Entities.Trips;
using Melroro.ApiClient.Api.Entities.Workorder;

namespace Melroro.ApiClient.Client
{
    public class ValbeTraClient : IValbeTraClient
    {
        /// <summary>
        /// BuildUrl builds absolute request URLs from this field, not from the HttpClient's
        /// BaseAddress.
        /// </summary>
        private readonly Uri _baseUri;
        private readonly HttpClient _httpClient;
        private readonly string _apikey;
        private readonly ILogger _logger;

        public ValbeTraClient(Uri baseUri, HttpClient httpClient, string apikey, ILogger logger)
        {
            _apikey = apikey;
            _logger = logger;
            _baseUri = baseUri;
            _httpClient = httpClient;
        }

        /// <summary>
        /// Each access makes a new endpoint object; TimeReport is the one built without the logger.
        /// </summary>
        public IWorkorderEndpoints Workorder => new Api.Entities.Workorder.Workorder(this, _logger);
        public ITimeReportEndpoints TimeReport => new Api.Entities.TimeReport.TimeReport(this);
        public ISyncEndpoints Sync => new Sync(this, _logger);
        public ITripsEndpoints Trips => new Trips(this, _logger);
        public IObjectItemEndpoints ObjectItem => new ObjectItem(this, _logger);

        public static ValbeTraClient Create(IHttpClientFactory httpClientFactory, Uri baseUri, string apiKey, ILogger logger = null, Action<HttpClient> httpClientOptions = null)
        {
            var client = httpClientFactory.CreateClient();
            client.BaseAddress = baseUri.AbsoluteUri.EndsWith("/") ? new Uri(baseUri.AbsoluteUri.Substring(0, baseUri.AbsoluteUri.Length - 1)) : baseUri;
            // Runs after BaseAddress is set, so the caller's options can override it.
            httpClientOptions?.Invoke(client);
            
            return new ValbeTraClient(baseUri, client, apiKey, logger);
        }

        /// <summary>
        /// Fetches this system's API base URL from the admin service, then builds a client for that
        /// URL with options.SystemHash as the API key.
        /// </summary>
        public static async Task<ValbeTraClient> Create(IHttpClientFactory httpClientFactory, ISystemOptions options, ILogger logger = null, Action<HttpClient> httpClientOptions = null)
        {
            var client = httpClientFactory.CreateClient("AdminApi");

            // Plain string concatenation: an ApiAdmin value ending in '/' yields '//' before api.
            var url = options.ApiAdmin + @"/api/MelroroSystem/" + options.SystemId + @"/api-url";
            var request = new HttpRequestMessage(HttpMethod.Get, url);
            request.Headers.Add("Authorization", "Basic <ADMIN_API_BASIC_CREDENTIALS>");
            request.Headers.Add("Accept", "application/json");
            var response = await client.SendAsync(request);
            // Throws on a non-success status, so unlike the request methods below, this factory
            // passes HTTP failures on to the caller.
            response.EnsureSuccessStatusCode();

            var json = await response.Content.ReadAsStringAsync();
            // Only systemBaseApiUrl is read from the reply; if it is missing, SystemBaseApiUrl
            // stays null and the Uri constructor below throws.
            var apiUrl = JsonConvert.DeserializeObject<ApiUrl>(json);
            
            var baseUri = new Uri(apiUrl.SystemBaseApiUrl);
            var httpCliet = httpClientFactory.CreateClient("ValbeTra");
            httpCliet.BaseAddress = baseUri.AbsoluteUri.EndsWith("/") ? new Uri(baseUri.AbsoluteUri.Substring(0, baseUri.AbsoluteUri.Length - 1)) : baseUri;
            httpClientOptions?.Invoke(httpCliet);
            
            return new ValbeTraClient(baseUri, httpCliet, options.SystemHash, logger);
        }

        /// <summary>
        /// Query values are escaped but keys are not, and an empty collection adds nothing.
        /// Example: a="x y" and b="1" give ?a=x%20y&amp;b=1. A key with several values sends them
        /// comma-joined in one pair, because the indexer joins them.
        /// </summary>
        public async Task<ApiResponse<TResponse>> Get<TResponse>(string endpoint, NameValueCollection queryParams = null)
        {
            var url = BuildUrl(endpoint);

            if (queryParams != null)
            {
                var paramsString = string.Join("&", queryParams.AllKeys.Select(k => $"{k}={Uri.EscapeDataString(queryParams[k])}"));
                if (!string.IsNullOrWhiteSpace(paramsString))
                    url += $"?{paramsString}";
            }

            var request = new HttpRequestMessage(HttpMethod.Get, url);
            return await SendRequestAsync<TResponse>(request);
        }

        /// <summary>
        /// Bypasses SendRequestAsync: it adds the key itself, returns the body bytes whatever the
        /// status code, logs nothing and lets exceptions reach the caller.
        /// </summary>
        public async Task<byte[]> GetFile(string endpoint)
        {
            var request = new HttpRequestMessage(HttpMethod.Get, BuildUrl(endpoint));
            request.Headers.Add("API-KEY", _apikey);
            var response = await _httpClient.SendAsync(request);
            return await response.Content.ReadAsByteArrayAsync();
        }

        public async Task<ApiResponse<TResponse>> Post<TResponse>(string endpoint)
        {
            var request = new HttpRequestMessage(HttpMethod.Post, BuildUrl(endpoint));
            return await SendRequestAsync<TResponse>(request);
        }

        /// <summary>
        /// The request object is serialized with JsonConvert and sent as UTF-8 application/json.
        /// </summary>
        public async Task<ApiResponse<TResponse>> Post<TResponse, TRequest>(string endpoint, TRequest request)
        {
            var requestMessage = new HttpRequestMessage(HttpMethod.Post, BuildUrl(endpoint));
            requestMessage.Content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            return await SendRequestAsync<TResponse>(requestMessage);
        }

        public async Task<ApiResponse<string>> Post(string endpoint)
        {
            var request = new HttpRequestMessage(HttpMethod.Post, BuildUrl(endpoint));
            return await SendRequestAsync<string>(request);
        }

        public async Task<ApiResponse<TResponse>> Put<TResponse, TRequest>(string endpoint, TRequest request)
        {
            var requestMessage = new HttpRequestMessage(HttpMethod.Put, BuildUrl(endpoint));
            requestMessage.Content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            return await SendRequestAsync<TResponse>(requestMessage);
        }

        /// <summary>
        /// The caller's content is sent as given, with no JSON serialization and no content type
        /// added here.
        /// </summary>
        public async Task<ApiResponse<TResponse>> PostFile<TResponse>(string endpoint, HttpContent httpContent)
        {
            var requestMessage = new HttpRequestMessage(HttpMethod.Post, BuildUrl(endpoint));
            requestMessage.Content = httpContent;
            return await SendRequestAsync<TResponse>(requestMessage);
        }

        public async Task<ApiResponse<TResponse>> PutFile<TResponse>(string endpoint, HttpContent httpContent)
        {
            var requestMessage = new HttpRequestMessage(HttpMethod.Put, BuildUrl(endpoint));
            requestMessage.Content = httpContent;
            return await SendRequestAsync<TResponse>(requestMessage);
        }
        
        /// <summary>
        /// Adds the API key, sends the request, and reads the body as text before checking the
        /// status. A success keeps the raw text for later parsing by ApiResponse. A non-success
        /// status is logged with its body and returned as a failure whose message is the request
        /// URL. Any exception, including one thrown while reading the body, is logged and returned
        /// as a 500 failure whose message is the inner exception's stack trace, or null when there
        /// is none. Log calls are skipped when no logger was given, and the Url and Method entries
        /// go into the log scope.
        /// </summary>
        private async Task<ApiResponse<TResponse>> SendRequestAsync<TResponse>(HttpRequestMessage httpRequestMessage)
        {
            httpRequestMessage.Headers.Add("API-KEY", _apikey);
            var scopedContext = new Dictionary<string, object>
                                {
                                    {"Url", httpRequestMessage.RequestUri.AbsoluteUri},
                                    {"Method", httpRequestMessage.Method.Method},
                                };

            try
            {
                var response = await _httpClient.SendAsync(httpRequestMessage);
                var json = await response.Content.ReadAsStringAsync();
                if (response.IsSuccessStatusCode)
                {
                    return ApiResponse<TResponse>.Success(json);
                }
                using (_logger?.BeginScope(scopedContext))
                {
                    _logger?.LogError($"MELRORO API responded with: {response.StatusCode}\n{json}");
                }

                return ApiResponse<TResponse>.Fail(response.StatusCode, httpRequestMessage.RequestUri.ToString());
            }
            catch (Exception exception)
            {
                using (_logger?.BeginScope(scopedContext))
                {
                    _logger?.LogError(exception, exception.Message);
                }
                return ApiResponse<TResponse>.Fail(HttpStatusCode.InternalServerError, exception.InnerException?.StackTrace);
            }
        }

        private string BuildUrl(string endpoint)
        {
            var baseUri = _baseUri.AbsoluteUri;

            if (baseUri.EndsWith("/"))
            {
                baseUri = baseUri.Substring(0, baseUri.Length - 1);
            }

            UriBuilder uriBuilder = new UriBuilder(baseUri);

            // The Path setter escapes '?', so a query in the endpoint goes to Query; a bare host's "/" path is
            // not doubled.
            var endpointParts = endpoint.Split(new[] { '?' }, 2);
            endpoint = endpointParts[0];
            if (endpointParts.Length > 1)
            {
                uriBuilder.Query = endpointParts[1];
            }

            if (endpoint.StartsWith("/"))
            {
                uriBuilder.Path = uriBuilder.Path.TrimEnd('/') + endpoint;
            }
            else
            {
                uriBuilder.Path = $"{uriBuilder.Path.TrimEnd('/')}/{endpoint}";
            }

            return uriBuilder.Uri.ToString();
        }

        /// <summary>
        /// Shape of the admin service's reply in the second Create; only systemBaseApiUrl is
        /// mapped.
        /// </summary>
        public class ApiUrl
        {
            [JsonProperty("systemBaseApiUrl")]
            public string SystemBaseApiUrl { get; set; }
        }
    }
}

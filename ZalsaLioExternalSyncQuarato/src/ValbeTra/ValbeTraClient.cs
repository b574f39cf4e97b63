/*
 * HTTP client for the ValbeTra API. Reads (cabinets, and a cabinet's keys, users and admins) go
 * through Get<T>, which deserializes the JSON body. Commands serialize their object to JSON, post
 * it through Post and check the response in ValidateResponse, except that check-in and check-out
 * ignore BadRequest. Every request opens its own HttpClient and sends the API key in an API-KEY
 * header, and endpoint paths are appended to the base URL as plain strings.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;

using Newtonsoft.Json;

using Serilog;

namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    using System.Threading.Tasks;

    [Serializable]
    public class ValbeTraException : Exception
    {
        /// <summary>
        /// Carries only the status code in its message; the response body goes to the log in
        /// ValidateResponse, not into the exception.
        /// </summary>
        public ValbeTraException(HttpStatusCode code) : base($"Melroro API responded unexpectedly with {code} status code")
        {
        }
    }

    public class ValbeTraClient : IValbeTraClient
    {
        /// <summary>
        /// Endpoints are appended with no separator, so this must end in a slash: a base ending
        /// .../api/ gives .../api/key-cabinet, while one ending .../api gives .../apikey-cabinet.
        /// </summary>
        private readonly string _baseUrl;
        private readonly string _apiKey;
        private readonly ILogger _logger;

        public ValbeTraClient(string baseUrl, string apiKey, ILogger logger)
        {
            _baseUrl = baseUrl;
            _apiKey = apiKey;
            _logger = logger;
        }
        
        public Task<System.Collections.Generic.IEnumerable<CabinetModelResult>> CabinetsAsync() => Get<System.Collections.Generic.IEnumerable<CabinetModelResult>>("key-cabinet");

        public Task<System.Collections.Generic.IEnumerable<CabinetKeyModelResult>> Keys(string idcab) => Get<System.Collections.Generic.IEnumerable<CabinetKeyModelResult>>("key-cabinet/" + idcab + "/keys");

        public Task<System.Collections.Generic.IEnumerable<CabinetUserModelResult>> Users(string idcab) => Get<System.Collections.Generic.IEnumerable<CabinetUserModelResult>>("key-cabinet/" + idcab + "/users");

        public Task<System.Collections.Generic.IEnumerable<CabinetUserModelResult>> Admins(string idcab) => Get<System.Collections.Generic.IEnumerable<CabinetUserModelResult>>("key-cabinet/" + idcab + "/admins");

        public async Task CheckOutKeyAsync(CheckOutKeyCommand command)
        {
            var endpoint = "key-cabinet/commands/check-out-key";
            var json = JsonConvert.SerializeObject(command);
            var response = await Post(endpoint, json);

            // Quarato may not have the key in their system. This should NOT terminate the sync.
            if (response.StatusCode == HttpStatusCode.BadRequest)
            {
                return;
            }

            await ValidateResponse(response, endpoint, json);
        }

        /// <summary>
        /// Does nothing on a 2xx status. Otherwise it reads the body, logs the full URL, the posted
        /// JSON, the status and the body as context with the error, and throws ValbeTraException,
        /// so command callers see that type rather than HttpRequestException.
        /// </summary>
        private async Task ValidateResponse(HttpResponseMessage response, string endpoint, string json)
        {
            if (!response.IsSuccessStatusCode)
            {
                var error = new ValbeTraException(response.StatusCode);
                var responseContent = await response.Content.ReadAsStringAsync();

                _logger.ForContext("url", GetEndpointUri(endpoint).AbsoluteUri)
                    .ForContext("json", json)
                    .ForContext("status", response.StatusCode)
                    .ForContext("response", responseContent)
                    .Error(error, error.Message);
                throw error;
            }
        }

        public async Task CheckInKeyAsync(CheckInKeyCommand command)
        {
            var endpoint = "key-cabinet/commands/check-in-key";
            var json = JsonConvert.SerializeObject(command);
            var response = await Post(endpoint, json);

            // Quarato may not have a key or they may already have registered it as returned.
            // This should NOT terminate the sync.
            if (response.StatusCode == HttpStatusCode.BadRequest)
            {
                return;
            }

            await ValidateResponse(response, endpoint, json);
        }

        /// <summary>
        /// Unlike check-in and check-out, a BadRequest here is not ignored: any non-success status
        /// throws through ValidateResponse, as in AlcotestFail, and in LogImport that stops the
        /// run.
        /// </summary>
        public async Task ReportIllegalOpening(ReportIllegalOpeningCommand command)
        {
            var endpoint = "key-cabinet/commands/illegal-opening";
            var json = JsonConvert.SerializeObject(command);
            var response = await Post(endpoint, json);

            await ValidateResponse(response, endpoint, json);
        }

        public async Task AlcotestFail(AlcotestFailCommand command)
        {
            var endpoint = "key-cabinet/commands/alcotest-fail";
            var json = JsonConvert.SerializeObject(command);
            var response = await Post(endpoint, json);

            await ValidateResponse(response, endpoint, json);
        }

        private async Task<HttpResponseMessage> Post(string endpoint, string json)
        {
            // A new HttpClient is created per request and disposed on return; SendAsync's default
            // completion option buffers the response body first, so callers can still read Content
            // afterwards.
            using (var httpClient = new HttpClient())
            {
                var uri = GetEndpointUri(endpoint);
                var request = new HttpRequestMessage(HttpMethod.Post, uri)
                {
                    Content = new StringContent(json, Encoding.UTF8, "application/json")
                };
                request.Headers.Add("API-KEY", _apiKey);
                return await httpClient.SendAsync(request);
            }
        }

        private Uri GetEndpointUri(string endpoint)
        {
            return new Uri(_baseUrl+endpoint);
        }

        /// <summary>
        /// A non-success status throws HttpRequestException from EnsureSuccessStatusCode, not
        /// ValbeTraException, and nothing is logged.
        /// </summary>
        private async Task<T> Get<T>(string endpoint)
        {
            // The body is read only after the status check; Json.NET's default settings apply, and
            // a body of JSON null yields null.
            var response = await Get(endpoint);
            response.EnsureSuccessStatusCode();

            // deserialize json string
            return JsonConvert.DeserializeObject<T>(await response.Content.ReadAsStringAsync());
        }

        private async Task<HttpResponseMessage> Get(string endpoint)
        {
            using (var httpClient = new HttpClient())
            {
                // Same concatenation as GetEndpointUri, so the same trailing-slash rule holds.
                var uri = new Uri(_baseUrl + endpoint);

                var request = new HttpRequestMessage(HttpMethod.Get, uri);
                request.Headers.Add("API-KEY", _apiKey);
                return await httpClient.SendAsync(request);
            }
        }
    }
}

/*
 * Posts organization payloads to the Zendesk REST API through a fresh HttpClient per call. Each
 * call gets a bearer token from AuthTokenManager first, which may trigger a refresh and a
 * repository write. Failures inside the HTTP block are rethrown as ZendeskException, with the
 * request URI, status and response text in Data. Create-or-update also records the request body.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.Zendesk.Export.Project.ZendeskApi
{
    /// <summary>
    /// Export target used by ExportProject. The returned bool feeds its hasApiCalls flag.
    /// </summary>
    public interface IZendeskApi
    {
        bool PostCreateUpdate(IZendeskOrganisationDto project);
    }

    public class ZendeskApi : IZendeskApi
    {
        private readonly AuthTokenManager _authTokenManager;
        private readonly string _baseUrl;

        public ZendeskApi(string baseUrl, AuthTokenManager authTokenManager)
        {
            _authTokenManager = authTokenManager;
            _baseUrl = baseUrl;
        }

        // Post Create or update
        public bool PostCreateUpdate(IZendeskOrganisationDto project)
        {
            // Serialization runs before the try block, so a serialization error propagates
            // unwrapped.
            var jsonString = JsonConvert.SerializeObject(project);

            // The token is fetched outside the try, so a missing stored token or a failed refresh
            // surfaces as its own exception rather than this method's ZendeskException.
            var accessToken = _authTokenManager.GetAccessToken();

            var client = new HttpClient();
            client.BaseAddress = new Uri(_baseUrl);
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            string responseStatus = null;
            string responseData = null;
            string requestUri = null;
            try
            {
                var requestMessage = new HttpRequestMessage()
                {
                    Method = HttpMethod.Post,
                    RequestUri = new Uri("/api/v2/organizations/create_or_update.json", UriKind.Relative),
                    Content = new StringContent(jsonString, Encoding.UTF8, "application/json"),
                };
                var response = client.SendAsync(requestMessage).GetAwaiter().GetResult();
                // Unlike the token refresh, the full URI is recorded here, since this path has no
                // query string.
                requestUri = response.RequestMessage?.RequestUri?.ToString();
                responseStatus = response.StatusCode.ToString();
                responseData = response.Content?.ReadAsStringAsync().GetAwaiter().GetResult();

                // A non-success status throws after the status and body have been captured. The
                // catch then wraps it, adding the request body.
                response.EnsureSuccessStatusCode();
            }
            catch (Exception ex)
            {
                throw new ZendeskException("Error calling Zendesk API", ex)
                {
                    Data =
                    {
                        ["RequestUri"] = requestUri,
                        ["RequestBody"] = jsonString,
                        ["ResponseStatus"] = responseStatus,
                        ["ResponseData"] = responseData,
                    }
                };
            }
            // Failures always throw, so this method returns true or does not return at all.
            return true;
        }

        /// <summary>
        /// Returns the raw JSON text from the users endpoint. It is not part of IZendeskApi, so
        /// ExportProject never calls it.
        /// </summary>
        public string GetUsers()
        {
            var accessToken = _authTokenManager.GetAccessToken();

            var client = new HttpClient();
            client.BaseAddress = new Uri(_baseUrl);
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            string responseStatus = null;
            string responseData = null;
            string requestUri = null;
            try
            {
                var requestMessage = new HttpRequestMessage()
                {
                    Method = HttpMethod.Get,
                    RequestUri = new Uri("/api/v2/users.json", UriKind.Relative),
                };
                var response = client.SendAsync(requestMessage).GetAwaiter().GetResult();
                requestUri = response.RequestMessage?.RequestUri?.ToString();
                responseStatus = response.StatusCode.ToString();
                responseData = response.Content?.ReadAsStringAsync().GetAwaiter().GetResult();
                response.EnsureSuccessStatusCode();

                return responseData;

            }
            catch (Exception ex)
            {
                throw new ZendeskException("Error calling Zendesk API", ex)
                {
                    Data =
                    {
                        ["RequestUri"] = requestUri,
                        ["ResponseStatus"] = responseStatus,
                        ["ResponseData"] = responseData,
                    }
                };
            }
        }
    }
}

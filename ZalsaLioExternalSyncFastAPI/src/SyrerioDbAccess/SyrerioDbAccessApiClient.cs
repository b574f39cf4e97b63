/*
 * Reads one error report from the SyrerioDbAccess service in two requests. GetErrorReport first
 * logs in with the stored credentials and system name to get a token. It then queries a data view
 * filtered by case id and sends that token in a header.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Threading.Tasks;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess.Models;

namespace ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess
{
    public class SyrerioDbAccessApiClient : ISyrerioDbAccessApiClient
    {
        private readonly string _username;
        private readonly string _password;
        private readonly string _systemName;
        /// <summary>
        /// Created here rather than taken from a factory, and held for the client's lifetime; the
        /// base URL is fixed at construction.
        /// </summary>
        private readonly HttpClient _httpClient;
        
        public SyrerioDbAccessApiClient(string baseUrl, string username, string password, string systemName)
        {
            _username = username;
            _password = password;
            _systemName = systemName;
            _httpClient = new HttpClient { BaseAddress = new Uri(baseUrl) };
        }

        public async Task<ErrorReport?> GetErrorReport(string caseId)
        {
            // A new token is requested on every call; none is cached.
            var accessToken = await GetAccessToken();

            var formUrlEncodedContent = new FormDataCollection(new Dictionary<string, string>
            {
                {"dataview", "API_VIEW_F_FELANMALAN"},
                { "systemname", _systemName },
                { "where[0].Field", "FE_SQ" },
                { "where[0].Operator", "Equals" },
                { "where[0].Value", caseId },
                { "top", "1" }
            }).ReadAsNameValueCollection();

            // Parameters go in the query string of a GET, built from the name-value collection's
            // string form.
            var request = new HttpRequestMessage(HttpMethod.Get, $@"Get?{formUrlEncodedContent}");
            request.Headers.Add("Access-Token", accessToken);
            
            var response = await _httpClient.SendAsync(request);
            // Any non-success status throws HttpRequestException before the body is read.
            response.EnsureSuccessStatusCode();

            var responseContent = await response.Content.ReadAsStringAsync();

            var result = JsonConvert.DeserializeObject<Response<ErrorReport>>(responseContent);

            // Returns null when the body is JSON null, has no data list, or has an empty list;
            // top=1 limits the view to one row.
            return result?.data?.FirstOrDefault();
        }

        private async Task<string> GetAccessToken()
        {
            var formUrlEncodedContent = new FormDataCollection(new Dictionary<string, string>
            {
                {"user", _username},
                {"password", _password},
                {"systemname", _systemName}
            }).ReadAsNameValueCollection();

            var request = new HttpRequestMessage(HttpMethod.Get, $@"Login?{formUrlEncodedContent}");
            var response = await _httpClient.SendAsync(request);
            response.EnsureSuccessStatusCode();
            
            // The whole response body, unparsed, becomes the Access-Token header value.
            return await response.Content.ReadAsStringAsync();
        }
    }
}

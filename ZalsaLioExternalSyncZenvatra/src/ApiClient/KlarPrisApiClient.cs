/*
 * Builds request URLs for the price service and fetches JSON from it. Endpoint holds the base
 * address, route, credentials and optional query values, and its AbsoluteUri getter validates them
 * and assembles a fresh Uri on every read. KlarPrisApiClient reads that Uri, issues a GET with a
 * new HttpClient per call, turns transport failures and non-success statuses into
 * KlarPrisApiException, and deserializes the body with Json.NET. The exception message keeps only
 * the scheme, host and path of the URL, so the apikey and token query values are left out of it.
 */
using Ardalis.GuardClauses;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.Zenvatra.ApiClient
{
    /// <summary>
    /// Mutable request description: set SearchText, paging, wholesalers or AccountId after
    /// construction and before reading AbsoluteUri.
    /// </summary>
    public class Endpoint
    {
        public Endpoint(string path, string topPath, string key, string token)
        {
            Path = path;
            TopPath = topPath;
            ApiKey = key;
            Token = token;
        }

        /// <summary>
        /// Root endpoint. Example: https://api.klarpris.se
        /// </summary>
        public string Path { get; set; }
        
        /// <summary>
        /// Endpoint. Example: GetCustomerWholesalers
        /// </summary>
        public string TopPath { get; set; }

        /// <summary>
        /// Apikey.
        /// </summary>
        public string ApiKey { get; set; }

        /// <summary>
        /// Authentication token.
        /// </summary>
        public string Token { get; set; }

        /// <summary>
        /// For pagination. Page number
        /// </summary>
        public int Page { get; set; }

        /// <summary>
        /// For pagination. Page size.
        /// </summary>
        public int PageSize { get; set; }

        /// <summary>
        /// List of wholesaler ids
        /// </summary>
        public ICollection<string> Wholesalers { get; set; }

        /// <summary>
        /// Account that should handle the prices.
        /// </summary>
        public int AccountId { get; set; }

        /// <summary>
        /// Search text for /SearchProducts
        /// </summary>
        public string SearchText { get; set; }
        

        /// <summary>
        /// Recomputed on each access, so property changes between reads are reflected, and the
        /// guards throw whenever Path, ApiKey or Token is missing.
        /// </summary>
        public Uri AbsoluteUri
        {
            get
            {
                return BuildUri();
            }
        }

        private Uri BuildUri()
        {
            // Path must contain non-whitespace text, while ApiKey and Token only need to be
            // non-empty, so a whitespace-only key passes.
            Ardalis.GuardClauses.Guard.Against.NullOrWhiteSpace(Path, nameof(Path));
            Ardalis.GuardClauses.Guard.Against.NullOrEmpty(ApiKey, nameof(ApiKey));
            Ardalis.GuardClauses.Guard.Against.NullOrEmpty(Token, nameof(Token));

            // Path is parsed by UriBuilder, and its existing path becomes the base that TopPath is
            // appended to.
            UriBuilder builder = new UriBuilder(Path);

            if (!string.IsNullOrWhiteSpace(TopPath))
            {
                // No separator is inserted: a base path "/" plus "SearchProducts" gives
                // "/SearchProducts", but a base path "/api" would give "/apiSearchProducts".
                builder.Path += TopPath;
            }

            // searchText is always sent, as an empty value when unset, so the query always begins
            // with apikey, token and searchText.
            string searchText = string.IsNullOrWhiteSpace(SearchText) ? string.Empty : SearchText;

            var queryparams = new List<string>();
            queryparams.Add($"apikey={Uri.EscapeDataString(ApiKey)}");
            queryparams.Add($"token={Uri.EscapeDataString(Token)}");
            queryparams.Add($"searchText={Uri.EscapeDataString(searchText)}");
            // Page, page size and account id are sent when set (above 0), each wholesaler id as its
            // own "wholesalers" parameter, e.g. "page=2&pageSize=50&wholesalers=7&wholesalers=9&accountId=3".
            if (Page > 0)
            {
                queryparams.Add($"page={Page}");
            }
            if (PageSize > 0)
            {
                queryparams.Add($"pageSize={PageSize}");
            }
            if (Wholesalers != null)
            {
                queryparams.AddRange(Wholesalers.Select(w => $"wholesalers={Uri.EscapeDataString(w)}"));
            }
            if (AccountId > 0)
            {
                queryparams.Add($"accountId={AccountId}");
            }
            
            // Each value was already escaped above, so the joined string is assigned as it is, and
            // UriBuilder supplies the leading '?'.
            builder.Query = ToQueryString(queryparams);

            return builder.Uri;
        }

        private static string ToQueryString(IEnumerable<string> queryParameters)
        {
            return String.Join("&", queryParameters);
        }
    }

    /// <summary>
    /// Client for KlarPris API.
    /// </summary>    
    public class KlarPrisApiClient : IKlarPrisApi
    {
        /// <summary>
        /// Ctor.
        /// </summary>
        public KlarPrisApiClient()
        {

        }

        /// <summary>
        /// Returns every hit the service sends for the search text; narrowing to an exact article
        /// number is left to the caller.
        /// </summary>
        public async Task<IEnumerable<Product>> SearchProducts(Endpoint endpoint)
        {
            using (var http = new HttpClient())
            {
                var url = endpoint.AbsoluteUri;
                var response = new HttpResponseMessage();

                try
                {
                    response = await http.GetAsync(url);
                }
                catch (Exception ex)
                {
                    // Network errors, timeouts and cancellations from GetAsync are wrapped, with
                    // the original exception kept as the inner exception.
                    throw new KlarPrisApiException(url, response, ex);
                }


                if (!response.IsSuccessStatusCode)
                {
                    throw new KlarPrisApiException(url, response);
                }

                // The body must be a JSON array of products; an empty body deserializes to null
                // rather than to an empty list.
                return JsonConvert.DeserializeObject<IEnumerable<Product>>(await response.Content.ReadAsStringAsync());
            }
        }

        /// <summary>
        /// Same request and error flow as SearchProducts, but the body is read as a list of
        /// wholesalers.
        /// </summary>
        public async Task<IEnumerable<CustomerWholeSaler>> GetCustomerWholesalers(Endpoint endpoint)
        {
            using (var http = new HttpClient())
            {
                var url = endpoint.AbsoluteUri;
                var response = new HttpResponseMessage();

                try
                {
                    response = await http.GetAsync(url);
                }
                catch (Exception ex)
                {
                    throw new KlarPrisApiException(url, response, ex);
                }
                
                if (!response.IsSuccessStatusCode)
                {
                    throw new KlarPrisApiException(url, response);
                }

                return JsonConvert.DeserializeObject<IEnumerable<CustomerWholeSaler>>(await response.Content.ReadAsStringAsync());
            }
        }
    }

    [Serializable]
    public class KlarPrisApiException : Exception
    {
        public KlarPrisApiException(Uri url, HttpResponseMessage response, Exception ex)
            : base($"Error occurred when trying to reach {url.GetLeftPart(UriPartial.Path)}. Response: {response.StatusCode} {response.ReasonPhrase}.", ex)
        { }

        public KlarPrisApiException(Uri url, HttpResponseMessage response)
            : base($"Error occurred when trying to reach {url.GetLeftPart(UriPartial.Path)}. Response: {response.StatusCode} {response.ReasonPhrase}.")
        { }
    }
}

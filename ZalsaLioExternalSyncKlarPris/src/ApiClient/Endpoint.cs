/*
 * Builds the request URI for a KlarPris call from a base address, an optional appended path and
 * credentials, plus optional paging, wholesaler and account filters. Callers set the properties
 * and then read AbsoluteUri. The URI is rebuilt on every read, so property changes made after one
 * read show up in the next.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;

namespace ZalsaLio.ExternalSync.KlarPris.ApiClient
{
    /// <summary>
    /// Describes one KlarPris request. SearchText does not affect the URI built here.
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

        public string Path { get; set; }
        public string TopPath { get; set; }
        public string ApiKey { get; set; }
        public string Token { get; set; }
        public int Page { get; set; }
        public int PageSize { get; set; }
        public ICollection<string> Wholesalers { get; set; }
        public int AccountId { get; set; }
        public int SearchText { get; set; }
        
        /// <summary>
        /// Each read calls BuildUri again, so it can throw ConfigurationErrorsException when Path,
        /// ApiKey or Token is missing.
        /// </summary>
        public Uri AbsoluteUri => BuildUri();

        private Uri BuildUri()
        {
            // Path is checked before the key and token, so a missing base URL is reported first
            // even when the credentials are missing too.
            if (string.IsNullOrWhiteSpace(Path))
            {
                throw new ConfigurationErrorsException("No URL set in configuration.");
            }
            var uriBuilder = new UriBuilder(Path);
            if (!string.IsNullOrWhiteSpace(TopPath))
            {
                // TopPath is appended as plain text with no separator added, so a base path
                // "/api/" plus "GetCustomerWholesalers" gives "/api/GetCustomerWholesalers".
                uriBuilder.Path += TopPath;
            }

            if (string.IsNullOrEmpty(ApiKey))
            {
                throw new ConfigurationErrorsException("No key set in configuration.");
            }
            if (string.IsNullOrEmpty(Token))
            {
                throw new ConfigurationErrorsException("No token set in configuration.");
            }

            var query = new List<string>();
            query.Add("apikey=" + Uri.EscapeDataString(ApiKey));
            query.Add("token=" + Uri.EscapeDataString(Token));

            // The searchText parameter is always sent, and its value is always empty.
            query.Add("searchText=" + Uri.EscapeDataString(string.Empty));
            // Page, page size and account id are sent when set (above 0), each wholesaler id as its
            // own "wholesalers" parameter.
            if (Page > 0)
            {
                query.Add("page=" + Page);
            }
            if (PageSize > 0)
            {
                query.Add("pageSize=" + PageSize);
            }
            if (Wholesalers != null)
            {
                // Each wholesaler id is escaped on its own, so "1" and "2" yield
                // "wholesalers=1&wholesalers=2". An empty collection adds nothing.
                query.AddRange(Wholesalers.Select(w => "wholesalers=" + Uri.EscapeDataString(w)));
            }
            if (AccountId > 0)
            {
                query.Add("accountId=" + AccountId);
            }

            // Parameters keep the order they were added: apikey, token and searchText first, then
            // the optional ones.
            uriBuilder.Query = ToQueryString(query);
            return uriBuilder.Uri;
        }

        /// <summary>
        /// Joins already-encoded name=value pairs with "&amp;"; no escaping happens here.
        /// </summary>
        private static string ToQueryString(IEnumerable<string> queryParameters)
        {
            return String.Join("&", queryParameters);
        }
    }
}

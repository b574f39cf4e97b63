/*
 * Reads IFS customers over OData with the injected authentication, either the whole customer view
 * or a delta. The delta first pages through a quick report filtered on its last modified column to
 * collect customer ids. It then reads the customer view in batches of ids joined by or. Every read
 * goes through GetPages, which keeps requesting @odata.nextLink until a page has none, so callers
 * always get complete lists.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.Infrastructure.ApiClient;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Main.Models;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Main
{
    public class IfsMainApiClient : AbstractApiClient, IIfsMainApiClient
    {
        /// <summary>
        /// Customers the API has access to, e,g
        ///     https://api.eu1.ifs.cloud/&lt;realm&gt;/int/main/CustomerHandling.svc/CustomerInfoSet
        /// </summary>
        public const string CustomersPath = "CustomerHandling.svc/CustomerInfoSet";

        /// <summary>
        /// The $select limits responses to these five columns, so the other IfsCustomerModel
        /// properties stay null on rows read by this client.
        /// </summary>
        public const string CustomersSelect = "CustomerId,Name,AssociationNo,Country,CustomerCategory";

        /// <summary>
        /// The name of the last modified time column of the quick report query, e.g
        ///     https://api.eu1.ifs.cloud/&lt;realm&gt;/int/main/QuickReports.svc/QuickReport_&lt;name&gt;()?$filter=C2_LAST_MODIFIED_TIME_ ge 2024-06-09T18:16:16Z
        /// </summary>
        public const string LastModifiedTimeColumn = "C2_LAST_MODIFIED_TIME_";

        /// <summary>
        /// The maximum number of customers requested per CustomerInfoSet filter request
        /// </summary>
        public const int CustomerIdsPerRequest = 50;

        public IfsMainApiClient(HttpClient httpClient, string baseUrl, IApiAuthentication authentication) : base(httpClient)
        {
            HttpClient.BaseAddress = new Uri(baseUrl.EnsureTrailingSlash());
            Authentication = authentication ?? throw new ArgumentNullException(nameof(authentication));
        }

        /// <summary>
        /// Requests built through this method ask for JSON responses.
        /// </summary>
        public override ApiRequest Request(HttpMethod method, string uri)
        {
            return base.Request(method, uri)
                .Header("Accept", "application/json");
        }

        public Task<List<IfsCustomerModel>> GetCustomers(CancellationToken cancellationToken)
        {
            var request = Get(CustomersPath)
                .QueryParam("$select", CustomersSelect);

            return GetPages<IfsCustomerModel>(request, cancellationToken);
        }

        /// <summary>
        /// The delta import query, in two steps,
        ///     1. https://api.eu1.ifs.cloud/&lt;realm&gt;/int/main/QuickReports.svc/QuickReport_&lt;name&gt;()?$filter=C2_LAST_MODIFIED_TIME_ ge 2024-06-09T18:16:16Z
        ///     2. https://api.eu1.ifs.cloud/&lt;realm&gt;/int/main/CustomerHandling.svc/CustomerInfoSet?$select=CustomerId%2CName%2CAssociationNo%2CCountry%2CCustomerCategory&amp;$filter=CustomerId eq '1001' or CustomerId eq '1002'
        /// </summary>
        public async Task<List<IfsCustomerModel>> GetCustomersModifiedSince(string quickReportId, DateTime modifiedSince, CancellationToken cancellationToken)
        {
            if (string.IsNullOrWhiteSpace(quickReportId))
                throw new ArgumentException("Quick report id cannot be empty", nameof(quickReportId));

            // The timestamp is computed once, so every page of the quick report uses the same
            // filter value.
            var timestamp = FormatTimestamp(modifiedSince);

            // The trimmed report id is escaped because it becomes part of the path, e.g. MyReport
            // gives QuickReport_MyReport(). The ge comparison is inclusive, so a row modified
            // exactly at modifiedSince is read again.
            var quickReportRequest = Get("QuickReports.svc/QuickReport_" + Uri.EscapeDataString(quickReportId.Trim()) + "()")
                .QueryParam("$filter", LastModifiedTimeColumn + " ge " + timestamp);

            var timestamps = await GetPages<IfsCustomerTimestampModel>(quickReportRequest, cancellationToken).ConfigureAwait(false);

            // Blank ids are dropped and duplicates collapse, so each customer is requested once.
            // For example, rows 1001, ' 1001' and 1002 give the two ids 1001 and 1002.
            var customerIds = timestamps.Select(t => t.CustomerId).Where(id => !string.IsNullOrWhiteSpace(id)).Select(id => id.Trim()).Distinct().ToList();
            var result = new List<IfsCustomerModel>();

            // Each request carries at most 50 ids: 120 ids give batches 0-49, 50-99 and 100-119.
            // No ids means no customer request and an empty result.
            for (int i = 0; i < customerIds.Count; i += CustomerIdsPerRequest)
            {
                // Single quotes are doubled, the OData string literal escape, so an id O'Neil
                // becomes 'O''Neil'. Two ids give CustomerId eq '1001' or CustomerId eq '1002'.
                var filter = string.Join(" or ", customerIds.Skip(i).Take(CustomerIdsPerRequest).Select(id => "CustomerId eq '" + id.Replace("'", "''") + "'"));

                var request = Get(CustomersPath)
                    .QueryParam("$select", CustomersSelect)
                    .QueryParam("$filter", filter);

                // A single batch may itself span several pages, which GetPages joins.
                result.AddRange(await GetPages<IfsCustomerModel>(request, cancellationToken).ConfigureAwait(false));
            }

            return result;
        }

        /// <summary>
        /// ToUniversalTime treats a value of unspecified kind as local, e.g. 20:16:16 at UTC+2
        /// gives 2024-06-09T18:16:16Z. The invariant culture keeps the digits and separators fixed.
        /// </summary>
        public static string FormatTimestamp(DateTime value)
        {
            return value.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Reads every page of a service call by following the nextLink of each response
        /// </summary>
        private async Task<List<T>> GetPages<T>(ApiRequest firstPage, CancellationToken cancellationToken)
        {
            var result = new List<T>();

            for (var page = firstPage; page != null;)
            {
                var json = await page.ToJson<ODataResponse<T>>(cancellationToken).ConfigureAwait(false);
                // A page without a value array adds nothing, but its nextLink is still followed.
                if (json.Value != null)
                    result.AddRange(json.Value);

                // An empty or missing nextLink ends the loop; otherwise the link is requested as
                // the next page.
                page = string.IsNullOrEmpty(json.NextLink) ? null : Get(json.NextLink);
            }

            return result;
        }
    }
}

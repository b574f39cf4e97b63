using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Text;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient
{
    /// <summary>
    /// Builds the request URI as Path, then "/TopPath", then "(guid)", then the query options.
    /// </summary>
    public class Endpoint
    {
        public Endpoint(string path)
        {
            Path = path;
        }

        public Endpoint(string path, string topPath)
        {
            Path = path;
            TopPath = topPath;
        }

        /// <summary>
        /// Main path to API that API client adds to request string. Configured as Parameter1 in Melroro easacc.
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        /// Top path to BC endpoint that API client adds to request string. In request string goes after Path. For example Path: http://localhost:7130/BC210/api/melroro/trop/v1.0a27/,
        /// TopPath: customers would make request http://localhost:7130/BC210/api/melroro/trop/v1.0a27/customers and a specific customer with guid: http://localhost:7130/BC210/api/melroro/trop/v1.0a27/customers(42aad677-a74b-ec11-9844-000d3a234d64)
        /// </summary>
        public string TopPath { get; set; }

        /// <summary>
        /// Guid of the targeted entity.
        /// </summary>
        public Guid? EntityGuid { get; set; }

        /// <summary>
        /// Odata filter that is appended to the request string. For example: $filter=shipment_date gt '2023-12-11T00:00:00Z'
        /// </summary>
        public string OdataFilter { get; set; }

        public int? Page { get; set; }
        public int? PageSize { get; set; }

        /// <summary>
        /// Request string that is produced from this endpoint's configuration.
        /// </summary>
        public Uri AbsoluteUri => BuildUri();

        private Uri BuildUri()
        {
            // Checked when AbsoluteUri is read, not when Path is set.
            if (string.IsNullOrWhiteSpace(Path))
            {
                throw new ConfigurationErrorsException("No URL set in configuration.");
            }

            // Build endpoint url
            var sb = new StringBuilder();
            var parametrizedOptions = new List<string>();

            // Path
            sb.Append(Path);

            // TopPath
            if (!string.IsNullOrWhiteSpace(TopPath))
            {
                // The "/" is inserted whatever Path ends with.
                sb.Append("/").Append(TopPath);
            }

            // Optional parameters
            if (EntityGuid.HasValue)
            {
                sb.Append($"({EntityGuid.Value})");
            }

            // Add parameter start if needed
            if (!string.IsNullOrWhiteSpace(OdataFilter) || Page.HasValue || PageSize.HasValue)
            {
                // The "?" is added only when at least one query option follows.
                sb.Append("?");
            }

            // Parameters
            // Paging
            if (Page.HasValue)
            {
                // Options are joined in this order. Page=2, PageSize=50 and OdataFilter "$filter=a
                // eq 1" give "?$page=2&$pagesize=50&$filter=a eq 1".
                parametrizedOptions.Add($"$page={Page}");
            }
            if (PageSize.HasValue)
            {
                parametrizedOptions.Add($"$pagesize={PageSize}");
            }

            // Filtering
            if (!string.IsNullOrWhiteSpace(OdataFilter))
            {
                // Appended as given, so it must carry its own "$filter=" prefix, and it is not
                // escaped here.
                parametrizedOptions.Add(OdataFilter);
            }

            // Parse parameters to the uri
            var joinedOptions = string.Join("&", parametrizedOptions);
            sb.Append(joinedOptions);

            // Throws UriFormatException if the assembled string is not an absolute URI.
            return new Uri(sb.ToString());
        }
    }
}

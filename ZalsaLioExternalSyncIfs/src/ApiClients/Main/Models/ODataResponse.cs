using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Main.Models
{
    /// <summary>
    /// OData v4 response shared by the queried views, e,g
    /// {
    ///     "@odata.context": "https://api.eu1.ifs.cloud/&lt;realm&gt;/int/main/CustomerHandling.svc/$metadata#CustomerInfoSet(CustomerId,Name,AssociationNo,Country,CustomerCategory)",
    ///     "value": [ ... ],
    ///     "@odata.nextLink": "https://api.eu1.ifs.cloud/&lt;realm&gt;/int/main/CustomerHandling.svc/CustomerInfoSet?$skiptoken=..."
    /// }
    /// </summary>
    public class ODataResponse<T>
    {
        /// <summary>
        /// Null when the response has no value array; GetPages then adds nothing for that page.
        /// </summary>
        [JsonPropertyName("value")]
        public List<T> Value { get; set; }

        /// <summary>
        /// The link to the next page, empty on the last page
        /// </summary>
        [JsonPropertyName("@odata.nextLink")]
        public string NextLink { get; set; }
    }
}

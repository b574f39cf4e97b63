/*
 * Graph page shape with both paging links; NextLink is null on the last page, where a delta query
 * sets DeltaLink.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class DeltaModel<T>
    {
        [JsonPropertyName("@odata.nextLink")]
        public string NextLink { get; set; }
        [JsonPropertyName("@odata.deltaLink")]
        public string DeltaLink { get; set; }
        public List<T> Value { get; set; }
    }
}

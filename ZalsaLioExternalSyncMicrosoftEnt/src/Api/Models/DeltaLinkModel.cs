/*
 * Delta response shape that keeps only @odata.deltaLink and the values, with no nextLink.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class DeltaLinkModel<T>
    {
        [JsonPropertyName("@odata.deltaLink")]
        public string DeltaLink { get; set; }
        public List<T> Value { get; set; }
    }
}

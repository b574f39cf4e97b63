using System.Text.Json.Serialization;
using ZalsaLio.ExternalSync.Next.ApiClient.Models;

namespace ZalsaLio.ExternalSync.Next.Imports.Workorder
{
    /// <summary>
    /// A work order as /workorder/ lists it. Invoiced is not read from Next: WorkorderSync sets it from the status codes.
    /// </summary>
    public class ImportedNextWorkorder : NextWorkorder
    {
        [JsonPropertyName("statusid")]
        public int StatusId { get; set; }
        [JsonIgnore]
        public bool Invoiced { get; set; }
    }

    /// <summary>
    /// An additional (variation) work order as /additionalworkorder/ lists it; Invoiced as on ImportedNextWorkorder.
    /// </summary>
    public class ImportedNextExtraWorkorder : NextAdditionalWorkorder
    {
        [JsonPropertyName("statusid")]
        public int StatusId { get; set; }
        [JsonIgnore]
        public bool Invoiced { get; set; }
    }
}

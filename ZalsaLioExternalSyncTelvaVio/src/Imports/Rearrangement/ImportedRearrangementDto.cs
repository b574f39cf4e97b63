/*
 * Wrapper for JSON objects that nest one rearrangement under an item key.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement
{
    public class ImportedRearrangementDto
    {
        [JsonProperty("item")]
        public ImportedRearrangement Item { get; set; }
    }
}

/*
 * Request body for importing a time report; the command's JSON names are set explicitly, while
 * ImportTimereportData has no attributes, so its names follow the serializer's settings.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class ImportTimereportCommand
    {
        [JsonPropertyName("externalSystem")]
        public string ExternalSystem { get; set; }

        [JsonPropertyName("updateIfExists")]
        public bool UpdateIfExists { get; set; }

        [JsonPropertyName("defaultValues")]
        public Dictionary<string, object> DefaultValues { get; set; }

        [JsonPropertyName("data")]
        public ImportTimereportData Data { get; set; }
    }

    public class ImportTimereportData
    {
        public int TimeReportId { get; set; }
        public string Description { get; set; }
        public System.DateTime? Date { get; set; }
        public int Status { get; set; }
    }
}

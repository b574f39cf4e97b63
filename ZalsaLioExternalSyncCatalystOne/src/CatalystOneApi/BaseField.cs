/*
 * Abstract base for JSON field objects that maps the "@"-prefixed keys for field id, mode, and
 * nullable modification and validity timestamps.
 */
using System;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

public abstract class BaseField
{
    [JsonProperty("@FIELD_ID")] public int FIELD_ID { get; set; }

    [JsonProperty("@MODE")] public int MODE { get; set; }

    [JsonProperty("@LAST_MODIFIED")] public DateTime? LAST_MODIFIED { get; set; }

    [JsonProperty("@VALID_FROM")] public DateTime? VALID_FROM { get; set; }
}

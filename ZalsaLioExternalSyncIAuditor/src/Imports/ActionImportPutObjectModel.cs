/*
 * Request body for writing a new description back to an action after import.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.IAuditor.Imports;

public class ActionImportPutObjectModel
{
    [JsonProperty("description")]
    public string Description { get; set; }
}

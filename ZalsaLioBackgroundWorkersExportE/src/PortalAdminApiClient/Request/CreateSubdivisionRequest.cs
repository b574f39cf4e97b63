/*
 * Shapes the JSON body for creating a subdivision as a companyId plus a nested data object, using
 * the keys named in the Newtonsoft.Json attributes.
 */
using Newtonsoft.Json;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request
{
    public class CreateSubdivisionDataRequest
    {
        [JsonProperty("subdivisionName")]
        public string SubdivisionName { get; set; }
        [JsonProperty("externalCompanyNumber")]
        public int ExternalCompanyId { get; set; }
        /// <summary>
        /// The JSON keys differ from the C# names here: InstallationId is sent as endpointId and
        /// VatNumber as fiscalId.
        /// </summary>
        [JsonProperty("endpointId")]
        public int InstallationId { get; set; }
        [JsonProperty("fiscalId")]
        public string VatNumber { get; set; }
    }

    public class CreateSubdivisionRequest
    {
        [JsonProperty("companyId")] public int CompanyId { get; set; }

        [JsonProperty("data")] public CreateSubdivisionDataRequest Data { get; set; }
    }
}

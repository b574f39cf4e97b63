/*
 * Installation body for ExportInstallation, nested under data, in which the environment name goes
 * out as endpointName. SystemId defaults to 5, while Properties has no default and is sent as null
 * when unset.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;

using Newtonsoft.Json;

public class CreateInstallationRequest
{
    [JsonProperty("data")]
    public CreateInstallationDataRequest Data { get; set; }
} // CreateInstallationRequest


public class CreateInstallationDataRequest
{
    [JsonProperty("companyId")]
    public int CompanyId { get; set; }

    [JsonProperty("endpointName")]
    public string EnvironmentName { get; set; }

    [JsonProperty("properties")]
    public PropertyRequest[] Properties { get; set; }

    [JsonProperty("systemId")]
    public int SystemId { get; set; } = 5;
} // CreateInstallationDataRequest

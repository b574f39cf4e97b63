/*
 * Wraps the company data under a data key for ExportCompany. PropertyRequest, a pair of id and
 * value, is shared by the company, installation and user requests.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;

using Newtonsoft.Json;

public class CreateCompanyRequest
{
    [JsonProperty("data")]
    public CreateCompanyDataRequest Data { get; set; }
} // CreateCompanyRequest


public class PropertyRequest
{
    [JsonProperty("propertyId")]
    public int Id { get; set; }

    [JsonProperty("propertyValue")]
    public string Value { get; set; }
} // PropertyRequest

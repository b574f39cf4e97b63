/*
 * Company fields sent inside CreateCompanyRequest.Data, under the JSON names given in the
 * attributes, so VatNumber goes out as fiscalId. Properties that are never assigned keep their
 * defaults. A fresh instance therefore sends customerNumber 99999, countryCode se, active true and
 * an empty properties array rather than null.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;

using System;
using Newtonsoft.Json;

public class CreateCompanyDataRequest
{
    [JsonProperty("companyName")]
    public string CompanyName { get; set; }

    [JsonProperty("fiscalId")]
    public string VatNumber { get; set; }

    [JsonProperty("companyCategoryId")]
    public int CompanyCategoryId { get; set; }

    [JsonProperty("customerNumber")]
    public int CustomerNumber { get; set; } = 99999;

    [JsonProperty("countryCode")]
    public string CountryCode { get; set; } = "se";

    [JsonProperty("active")]
    public bool Active { get; set; } = true;

    [JsonProperty("properties")]
    public PropertyRequest[] Properties { get; set; } = Array.Empty<PropertyRequest>();
} // CreateCompanyDataRequest

/*
 * Holds the company response from the Biluppgifter API, binding the JSON member named "data" to
 * Data.
 */
using System.Text.Json.Serialization;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

public class BiluppgifterApiCompanyDtoResult
{
    [JsonPropertyName("data")]
    public endpoint_Company_Data Data { get; set; }
}

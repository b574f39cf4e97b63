/*
 * Address block carried under the owner's ts_address key, with municipality and county names and
 * codes. The codes are strings, while zip_code binds to a non-nullable int, so a missing key gives
 * 0.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class TransportstyrelsenAddress
{
    public string? Name { get; set; }

    [JsonPropertyName("zip_code")]
    public int PostalCode { get; set; }

    public string? City { get; set; }

    public string? Municipality { get; set; }

    public string? County { get; set; }

    [JsonPropertyName("municipality_code")]
    public string? MunicipalityCode { get; set; }

    [JsonPropertyName("county_code")]
    public string? CountyCode { get; set; }
}

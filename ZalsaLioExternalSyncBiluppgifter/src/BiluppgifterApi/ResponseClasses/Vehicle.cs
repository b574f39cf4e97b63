/*
 * Response shape for a vehicle lookup: a data array of vehicle entries plus meta. Every key is
 * named explicitly, so binding does not depend on the serializer's case settings.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class VehicleData
{
    [JsonPropertyName("type")]
    public string? Type { get; set; }

    [JsonPropertyName("attributes")]
    public Attributes? Attributes { get; set; }

    [JsonPropertyName("basic")]
    public Basic? Basic { get; set; }

    [JsonPropertyName("inspection")]
    public Inspection? Inspection { get; set; }

    [JsonPropertyName("status")]
    public Status? Status { get; set; }

    [JsonPropertyName("technical")]
    public Technical? Technical { get; set; }
}

public class Vehicle
{
    /// <summary>
    /// This is an array, so one response can carry several entries; if data is absent the property
    /// is null rather than empty.
    /// </summary>
    [JsonPropertyName("data")]
    public VehicleData[]? VehicleData { get; set; }

    [JsonPropertyName("meta")]
    public Meta? Meta { get; set; }

}

/*
 * Registration status of a vehicle: import, leasing and credit flags, registration and ownership
 * dates, owner count and tax. Dates and months are kept as the strings received and are not
 * parsed.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class StatusData
{
    /// <summary>
    /// Status, Imported, Leasing and BoughtOnCredit are non-nullable, so a missing key gives 0 or
    /// false and an absent value cannot be told apart from a real one.
    /// </summary>
    public int Status { get; set; }

    public bool Imported { get; set; }

    [JsonPropertyName("origin_code")]
    public int? OriginCode { get; set; }

    [JsonPropertyName("manufacture_month")]
    public string? ManufacturingMonth { get; set; }

    [JsonPropertyName("manufacture_country")]
    public string? ManufacturingCountry { get; set; }

    public bool Leasing { get; set; }

    [JsonPropertyName("bought_on_credit")]
    public bool BoughtOnCredit { get; set; }

    [JsonPropertyName("pre_registered")]
    public string? PreregistrationDate { get; set; }

    [JsonPropertyName("first_registered")]
    public string? FirstRegistrationDate { get; set; }

    [JsonPropertyName("first_on_swedish_roads")]
    public string? FirstTimeOnSwedishRoads { get; set; }

    [JsonPropertyName("number_of_owners")]
    public int? NumberOfOwners { get; set; }

    [JsonPropertyName("latest_owner_change")]
    public string? LastChangeOfOwnership { get; set; }

    public int? Tax { get; set; }
    
    /// <summary>
    /// Typed as object, so any JSON value that arrives is kept as a raw JsonElement.
    /// </summary>
    [JsonPropertyName("malus_tax")]
    public object MalusTax { get; set; }

    [JsonPropertyName("tax_month")]
    public string? TaxMonth { get; set; }
}

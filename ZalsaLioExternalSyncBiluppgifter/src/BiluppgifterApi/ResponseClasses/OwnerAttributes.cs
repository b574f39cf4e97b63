/*
 * Describes a vehicle owner: identity numbers, name, address, purchase details and the address
 * under ts_address. Snake-case keys are bound through JsonPropertyName, and the other properties
 * rely on the serializer's name matching.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class OwnerAttributes
{
    [JsonPropertyName("pnr")]
    public ulong? PersonalIdentityNumber { get; set; }

    public string? Status { get; set; }

    public string? Sex { get; set; }

    /// <summary>
    /// BirthYear and PurchaseStatus are non-nullable, so a missing key leaves 0 and a JSON null
    /// makes deserialization fail.
    /// </summary>
    [JsonPropertyName("birth_year")]
    public int BirthYear { get; set; }

    public Name? Name { get; set; }

    public Address? Address { get; set; }

    [JsonPropertyName("ad_block")]
    public int? AdBlock { get; set; }

    [JsonPropertyName("purchase_status")]
    public int PurchaseStatus { get; set; }

    [JsonPropertyName("purchase_date")]
    public string? PurchaseDate { get; set; }

    [JsonPropertyName("orgnr")]
    public ulong? CorporateIdentityNumber { get; set; }

    /// <summary>
    /// Typed as object, so the serializer keeps the raw JSON value as a JsonElement without
    /// checking its shape.
    /// </summary>
    [JsonPropertyName("status_detailed")]
    public object? StatusDetailed { get; set; }

    [JsonPropertyName("legal_group")]
    public string? LegalGroup { get; set; }

    [JsonPropertyName("ts_branch_number")]
    public object ? TransportstyrelsenBranchNumber { get; set; }

    [JsonPropertyName("ts_address")]
    public TransportstyrelsenAddress? TransportstyrelsenAddress { get; set; }
}

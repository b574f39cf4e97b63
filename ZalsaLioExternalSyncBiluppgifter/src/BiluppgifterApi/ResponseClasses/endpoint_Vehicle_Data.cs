/*
 * Vehicle entry with the same sections as VehicleData plus an Owner. No key has JsonPropertyName,
 * so binding follows the serializer's name matching.
 */
namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class endpoint_Vehicle_Data
{
    public string? Type { get; set; }

    public Attributes? Attributes { get; set; }

    public Basic? Basic { get; set; }

    public Inspection? Inspection { get; set; }

    public Status? Status { get; set; }

    public Owner? Owner { get; set; }

    public Technical? Technical { get; set; }
}

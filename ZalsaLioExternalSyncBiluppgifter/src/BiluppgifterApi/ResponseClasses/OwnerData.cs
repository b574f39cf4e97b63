/*
 * Holds the type tag and the attribute set of one owner record, as Owner stores it.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;


public class OwnerData
{
    public string? Type { get; set; }
    public OwnerAttributes? Attributes { get; set; }
}

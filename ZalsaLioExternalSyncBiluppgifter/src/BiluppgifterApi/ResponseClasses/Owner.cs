/*
 * Holds an owner record whose Data value is read by OwnerDataConverter instead of default binding.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class Owner
{
    [JsonConverter(typeof(OwnerDataConverter))]
    public OwnerData? Data { get; set; }
}

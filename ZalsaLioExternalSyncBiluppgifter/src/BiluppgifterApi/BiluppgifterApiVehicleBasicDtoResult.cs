/*
 * Wraps the basic vehicle payload of an API response in one Data property.
 */
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

public class BiluppgifterApiVehicleBasicDtoResult
{
    public endpoint_Vehicle_Basic_Data Data { get; set; }
}

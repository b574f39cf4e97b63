/*
 * Wraps the vehicle status payload of an API response in one Data property.
 */
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

public class BiluppgifterApiVehicleStatusDtoResult
{
    public endpoint_Vehicle_Status_Data Data { get; set; }
}

/*
 * Wraps the technical payload of an API response, which TechnicalDataModel reads, in Data.
 */
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

public class BiluppgifterApiVehicleTechnicalDtoResult
{
    public endpoint_Vehicle_Technical_Data Data { get; set; }
}

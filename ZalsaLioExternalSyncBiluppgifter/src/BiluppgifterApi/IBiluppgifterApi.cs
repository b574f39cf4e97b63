/*
 * Contract for looking up vehicle data, where each method takes one identifier and returns a typed
 * result synchronously. Six methods take a license plate and differ in which details they return.
 * GetVehicles instead takes a corporate identity number.
 */
namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

public interface IBiluppgifterApi
{
    BiluppgifterApiVehicleDtoResult GetVehicle(string licensePlate);
    BiluppgifterApiVehicleBasicDtoResult GetVehicleWithBasic(string licensePlate);
    BiluppgifterApiVehicleStatusDtoResult GetVehicleWithStatus(string licensePlate);
    BiluppgifterApiVehicleOwnerDtoResult GetVehicleWithOwner(string licensePlate);
    BiluppgifterApiVehicleInspectionDtoResult GetVehicleWithInspection(string licensePlate);
    BiluppgifterApiVehicleTechnicalDtoResult GetVehicleWithTechnical(string licensePlate);
    BiluppgifterApiCompanyDtoResult GetVehicles(string corporateIdentityNumber);
}

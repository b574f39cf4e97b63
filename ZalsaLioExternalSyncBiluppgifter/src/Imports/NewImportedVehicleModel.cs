/*
 * Adapts the full vehicle response from GetVehicle to INewImportedVehicleModel, which Run passes
 * to ValidateBasicVehicleData. Each property reads attributes, basic data or status data at access
 * time. Origin, plate reuse and the two dates go through ApiConverter, and the manufacturing month
 * string is exposed unchanged as ManufacturingDate.
 */
using System;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

namespace ZalsaLio.ExternalSync.Biluppgifter.Imports;

public class NewImportedVehicleModel : INewImportedVehicleModel
{
    private readonly BiluppgifterApiVehicleDtoResult _vehicle;
    
    public NewImportedVehicleModel(BiluppgifterApiVehicleDtoResult vehicle)
    {
        _vehicle = vehicle;
    }
    
    public string LicensePlate => _vehicle.Data.Attributes.LicensePlate;
    public string Vin => _vehicle.Data.Attributes.Vin;
    public string Manufacturer => _vehicle.Data.Basic.Data.Make;
    public string Model => _vehicle.Data.Basic.Data.Model;
    public int VehicleYear => _vehicle.Data.Basic.Data.VehicleYear;
    public int ModelYear => _vehicle.Data.Basic.Data.ModelYear;
    public int ReusedLicensePlate => ApiConverter.BoolToInt(_vehicle.Data.Basic.Data.ReusedLicensePlate);

    public string Origin =>
        ApiConverter.Origin(_vehicle.Data.Status.Data.OriginCode);
    public string ManufacturingDate => _vehicle.Data.Status.Data.ManufacturingMonth;
    public string ManufacturingCountry => _vehicle.Data.Status.Data.ManufacturingCountry;
    public DateTime FirstRegistrationDate => ApiConverter.StringToDateTime(_vehicle.Data.Status.Data.FirstRegistrationDate);
    /// <summary>
    /// The first date in traffic is read from the FirstTimeOnSwedishRoads field.
    /// </summary>
    public DateTime FirstDateInTraffic => ApiConverter.StringToDateTime(_vehicle.Data.Status.Data.FirstTimeOnSwedishRoads);
}

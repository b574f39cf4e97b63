/*
 * Forwards a new imported vehicle model as INewImportedVehicleDto. ValidateBasicVehicleData uses
 * it to update the basic data of a vehicle that is already imported. Values are read from the
 * model at access time, with no conversion.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;
using System;

namespace ZalsaLio.Services.ImportedVehicle;

public class NewImportedVehicleDto : INewImportedVehicleDto
{
    private readonly INewImportedVehicleModel _newImportedVehicleModel;

    public NewImportedVehicleDto(INewImportedVehicleModel newImportedVehicleModel)
    {
        _newImportedVehicleModel = newImportedVehicleModel;
    }

    #region Implementation of INewImportedVehicleDto

    /// <summary>
    /// The service resolves the vehicle id from this plate before the DTO is built, so the plate
    /// also picks the target vehicle.
    /// </summary>
    public string LicensePlate => _newImportedVehicleModel.LicensePlate;
    public string Vin => _newImportedVehicleModel.Vin;
    public string Manufacturer => _newImportedVehicleModel.Manufacturer;
    public string Model => _newImportedVehicleModel.Model;
    public int VehicleYear => _newImportedVehicleModel.VehicleYear;
    public int ModelYear => _newImportedVehicleModel.ModelYear;
    /// <summary>
    /// ReusedLicensePlate is an int and ManufacturingDate is a string, and both pass through as the
    /// model types them.
    /// </summary>
    public int ReusedLicensePlate => _newImportedVehicleModel.ReusedLicensePlate;
    public string Origin => _newImportedVehicleModel.Origin;
    public string ManufacturingDate => _newImportedVehicleModel.ManufacturingDate;
    public string ManufacturingCountry => _newImportedVehicleModel.ManufacturingCountry;
    public DateTime FirstRegistrationDate => _newImportedVehicleModel.FirstRegistrationDate;
    public DateTime FirstDateInTraffic => _newImportedVehicleModel.FirstDateInTraffic;

    #endregion
}

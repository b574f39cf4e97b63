/*
 * Read-only model over an imported-vehicle-with-owner DTO result, forwarding the id, plate and
 * owner on each access.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;

namespace ZalsaLio.Services.ImportedVehicle;

public class ImportedVehicleWithOwnerModel : IImportedVehicleWithOwnerModel
{
    private readonly IImportedVehicleWithOwnerDtoResult _vehicleWithOwnerDtoResult;

    public ImportedVehicleWithOwnerModel(IImportedVehicleWithOwnerDtoResult vehicleWithOwnerDtoResult)
    {
        _vehicleWithOwnerDtoResult = vehicleWithOwnerDtoResult;
    }

    #region Implementation of IImportedVehicleWithOwnerModel

    public int Id => _vehicleWithOwnerDtoResult.Id;
    public string LicensePlate => _vehicleWithOwnerDtoResult.LicensePlate;
    /// <summary>
    /// This is the stored owner that UpdateOwnership compares with the fresh owner.
    /// </summary>
    public string Owner => _vehicleWithOwnerDtoResult.Owner;

    #endregion
}

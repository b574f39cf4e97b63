/*
 * Forwards every member of a manual vehicle model as IManualVehicleDto and reads the model on each
 * access. ImportedVehicleService.AddNewVehiclesToVehicle builds one of these for each vehicle it
 * adds.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;
using System;

namespace ZalsaLio.Services.ImportedVehicle;

public class ManualVehicleDto : IManualVehicleDto
{
    private readonly IManualVehicleModel _manualVehicleModel;

    public ManualVehicleDto(IManualVehicleModel manualVehicleModel)
    {
        _manualVehicleModel = manualVehicleModel;
    }

    #region Implementation of IManualVehicleDto

    public string LicensePlate => _manualVehicleModel.LicensePlate;
    public string Name => _manualVehicleModel.Name;
    public string Brand => _manualVehicleModel.Brand;
    public string Model => _manualVehicleModel.Model;
    public string ModelYear => _manualVehicleModel.ModelYear;
    public int? Seats => _manualVehicleModel.Seats;
    public string Color => _manualVehicleModel.Color;
    public int? Fuel => _manualVehicleModel.Fuel;
    public int? Hook => _manualVehicleModel.Hook;
    public int? Type => _manualVehicleModel.Type;
    public int? Status => _manualVehicleModel.Status;
    public int? Category => _manualVehicleModel.Category;
    /// <summary>
    /// CompanyId is non-nullable. It is the company whose manually entered plates the service
    /// checks before adding the vehicle.
    /// </summary>
    public int CompanyId => _manualVehicleModel.CompanyId;
    public int? OdometerKm => _manualVehicleModel.OdometerKm;
    public string OdometerRead => _manualVehicleModel.OdometerRead;
    public string Acquired => _manualVehicleModel.Acquired;
    public DateTime Created => _manualVehicleModel.Created;
    public int? Deleted => _manualVehicleModel.Deleted;
    /// <summary>
    /// Comment comes from the model here, whereas FixManualVehicleDto returns a fixed text.
    /// </summary>
    public string Comment => _manualVehicleModel.Comment;

    #endregion
}

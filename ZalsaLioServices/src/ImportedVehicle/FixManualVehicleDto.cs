/*
 * Settable implementation of IManualVehicleDto in which the caller fills each vehicle field
 * directly, unlike ManualVehicleDto, which forwards them from a model.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using System;

namespace ZalsaLio.Services.ImportedVehicle;

public class FixManualVehicleDto : IManualVehicleDto
{
    #region Implementation of IManualVehicleDto

    public string LicensePlate { get; set; }
    public string Name { get; set; }
    public string Brand { get; set; }
    public string Model { get; set; }
    public string ModelYear { get; set; }
    public int? Seats { get; set; }
    public string Color { get; set; }
    public int? Fuel { get; set; }
    public int? Hook { get; set; }
    public int? Type { get; set; }
    public int? Status { get; set; }
    public int? Category { get; set; }
    public int CompanyId { get; set; }
    public int? OdometerKm { get; set; }
    public string OdometerRead { get; set; }
    public string Acquired { get; set; }
    public DateTime Created { get; set; }
    public int? Deleted { get; set; }

    /// <summary>
    /// Comment has no setter and returns the same fixed text for every instance, whatever the other
    /// fields hold.
    /// </summary>
    public string Comment => "automatically generated";

    #endregion
}

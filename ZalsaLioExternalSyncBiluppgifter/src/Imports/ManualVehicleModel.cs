/*
 * Turns one entry from the company vehicle list into the record that Run hands to
 * AddNewVehiclesToVehicle, tagged with the owning company's id. Values are read from the wrapped
 * entry when accessed, and several fields are fixed constants or null.
 */
using System;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

namespace ZalsaLio.ExternalSync.Biluppgifter.Imports;

public class ManualVehicleModel : IManualVehicleModel
{
    private readonly VehicleData _vehicle;

    public ManualVehicleModel(int companyId, VehicleData vehicle)
    {
        CompanyId = companyId;
        _vehicle = vehicle;
    }

    public int CompanyId { get; }
    public string LicensePlate => _vehicle.Attributes.LicensePlate;
    public string Name => _vehicle.Attributes.LicensePlate;
    public string? Brand => _vehicle.Basic.Data.Make;
    public string? Model => _vehicle.Basic.Data.Model;
    public string? ModelYear => _vehicle.Basic.Data.ModelYear.ToString();

    /// <summary>
    /// Seats counts the driver on top of the passengers: 4 passengers gives 5 seats, while 0 stays
    /// 0.
    /// </summary>
    public int Seats => AddDriver(_vehicle.Technical.Data.NumberOfPassengers);

    private static int AddDriver(int passengers)
    {
        return passengers > 0 ? passengers + 1 : passengers;
    }

    public string? Color => _vehicle.Basic.Data.Color;
    public int? Fuel => null;
    public int? Hook => null;
    public int? Type => null;
    /// <summary>
    /// Status codes are remapped: 1 stays 1, 3 stays 3, and 2 or any other code becomes 0.
    /// </summary>
    public int? Status => GetStatus(_vehicle.Status.Data.Status);

    private static int? GetStatus(int status)
    {
        switch (status)
        {
            case 1:
                return 1;
            case 2:
                return 0;
            case 3:
                return 3;
            default:
                return 0;
        }
    }

    public int? Category => null;
    public int? OdometerKm => _vehicle.Inspection.Data.Meter;
    public string OdometerRead => _vehicle.Inspection.Data.LastInspectionDate;
    public string Acquired => _vehicle.Status.Data.LastChangeOfOwnership;
    /// <summary>
    /// Created is taken from the local clock at each read, not at construction.
    /// </summary>
    public DateTime Created => DateTime.Now;
    public int? Deleted => 0;
    public string Comment => "Fordon automatiskt hämtat via Melroro.";
}

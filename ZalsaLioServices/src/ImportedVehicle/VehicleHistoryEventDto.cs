/*
 * Exposes a vehicle history event model as IVehicleHistoryEventDto and reads the vehicle id, date
 * and event text from the model on each access. It serves both single updates and
 * AddVehicleHistoryEvents batches.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;
using System;

namespace ZalsaLio.Services.ImportedVehicle;

public class VehicleHistoryEventDto : IVehicleHistoryEventDto
{
    private readonly IVehicleHistoryEventModel _vehicleHistoryEventModel;

    public int VehicleId => _vehicleHistoryEventModel.VehicleId;
    public DateTime Date => _vehicleHistoryEventModel.Date;
    public string Event => _vehicleHistoryEventModel.Event;

    public VehicleHistoryEventDto(IVehicleHistoryEventModel vehicleHistoryEventModel)
    {
        _vehicleHistoryEventModel = vehicleHistoryEventModel;
    }
}

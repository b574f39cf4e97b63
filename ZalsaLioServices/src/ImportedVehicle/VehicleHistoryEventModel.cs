/*
 * Settable vehicle history event with vehicle id, date and event text, filled by
 * UpdateInspectionDetails.
 */
using ZalsaLio.Core.Services.ImportedVehicle;
using System;

namespace ZalsaLio.Services.ImportedVehicle;

public class VehicleHistoryEventModel : IVehicleHistoryEventModel
{
    public int VehicleId { get; set; }
    public DateTime Date { get; set; }
    public string Event { get; set; }
}

/*
 * Settable bundle of vehicle id, inspection details, technical data and history event that
 * UpdateInspectionDetails fills before wrapping it in UpdateInspectedVehicleDto.
 */
using ZalsaLio.Core.Services.ImportedVehicle;

namespace ZalsaLio.Services.ImportedVehicle;

public class UpdateInspectedVehicleModelResult : IUpdateInspectedVehicleModelResult
{
    #region Implementation of IUpdateInspectedVehicleModelResult

    public int VehicleId { get; set; }
    public IInspectionDetailsModel InspectionDetails { get; set; }
    public ITechnicalDataModel TechnicalData { get; set; }
    public IVehicleHistoryEventModel VehicleHistoryEvent { get; set; }
    #endregion
}

/*
 * Turns an inspected-vehicle model result into the DTO passed to the repository's
 * UpdateInspectedVehicle, wrapping each nested model in its own DTO.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;

namespace ZalsaLio.Services.ImportedVehicle;

public class UpdateInspectedVehicleDto : IUpdateInspectedVehicleDto
{
    private readonly IUpdateInspectedVehicleModelResult _vehicle;

    public UpdateInspectedVehicleDto(IUpdateInspectedVehicleModelResult vehicle)
    {
        _vehicle = vehicle;

        // The nested DTOs are built once here, while VehicleId is read from the model on each
        // access.
        InspectionDetails = new InspectionDetailsDto(vehicle.InspectionDetails);
        TechnicalData = new TechnicalDataDto(vehicle.TechnicalData);
        VehicleHistoryEvent = new VehicleHistoryEventDto(vehicle.VehicleHistoryEvent);
    }

    #region Implementation of IUpdateInspectedVehicleDto

    public int VehicleId => _vehicle.VehicleId;
    public IInspectionDetailsDto InspectionDetails { get; }
    public ITechnicalDataDto TechnicalData { get; }
    public IVehicleHistoryEventDto VehicleHistoryEvent { get; }
    #endregion
}

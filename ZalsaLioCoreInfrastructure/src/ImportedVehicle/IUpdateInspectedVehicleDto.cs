namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// Used to update the properties of imported vehicle that has new inspection.
    /// </summary>
    public interface IUpdateInspectedVehicleDto
    {
        /// <summary>
        /// Vehicle's database Id.
        /// </summary>
        int VehicleId { get; }

        /// <summary>
        /// Inspection details, technical data and a history event, grouped so that
        /// UpdateInspectedVehicle gets them in one call.
        /// </summary>
        IInspectionDetailsDto InspectionDetails { get; }

        ITechnicalDataDto TechnicalData { get; }

        IVehicleHistoryEventDto VehicleHistoryEvent { get; }
    }
}

using System;

namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// One dated vehicle event. AddVehicleHistoryEvents takes a set of these, and
    /// IUpdateInspectedVehicleDto carries one.
    /// </summary>
    public interface IVehicleHistoryEventDto
    {
        /// <summary>
        /// Vehicle's database Id.
        /// </summary>
        int VehicleId { get; }

        /// <summary>
        /// Date when the specified event took place.
        /// </summary>
        DateTime Date { get; }

        /// <summary>
        /// Describes the event that occurred.
        /// </summary>
        string Event { get; }
    }
}

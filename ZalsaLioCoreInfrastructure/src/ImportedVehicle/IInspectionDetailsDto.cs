using System;

namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// Inspection details
    /// </summary>
    public interface IInspectionDetailsDto
    {
        /// <summary>
        /// Vehicle's inspection status
        /// </summary>
        string InspectionStatus { get; }

        /// <summary>
        /// Last inspection date
        /// </summary>
        DateTime LastInspectionDate { get; }

        /// <summary>
        ///Date the inspection is valid until
        /// </summary>
        DateTime InspectionValidUntil { get; }


        /// <summary>
        /// Vehicle's mileage
        /// </summary>
        string Odometer { get; }
    }
}

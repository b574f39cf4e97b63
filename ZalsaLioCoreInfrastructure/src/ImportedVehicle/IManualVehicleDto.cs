/*
 * Carries a manually entered vehicle, passed whole to
 * IImportedVehicleRepository.AddVehicleToVehicle.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    public interface IManualVehicleDto
    {
        string LicensePlate { get; }

        string Name { get; }

        string Brand { get; }

        string Model { get; }

        string ModelYear { get; }

        int? Seats { get; }

        string Color { get; }

        int? Fuel { get; }

        int? Hook { get; }

        int? Type { get; }

        int? Status { get; }

        int? Category { get; }

        /// <summary>
        /// CompanyId is the only non-nullable int here; every other numeric field may be null.
        /// </summary>
        int CompanyId { get; }

        int? OdometerKm { get; }

        /// <summary>
        /// OdometerRead, Acquired and ModelYear are plain strings, not parsed dates or numbers.
        /// </summary>
        string OdometerRead { get; }

        string Acquired { get; }

        DateTime Created { get; }

        int? Deleted { get; }

        string Comment { get; }
    }
}

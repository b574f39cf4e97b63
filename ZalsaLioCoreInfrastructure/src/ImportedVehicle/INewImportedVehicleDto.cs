using System;

namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// DTO containing new ImportedVehicles
    /// </summary>
    public interface INewImportedVehicleDto
    {
        /// <summary>
        /// Vehicle's license plate
        /// </summary>
        string LicensePlate { get; }

        /// <summary>
        /// Vehicle's vin number
        /// </summary>
        string Vin { get; }

        /// <summary>
        /// Vehicle's manufacturer
        /// </summary>
        string Manufacturer { get; }

        /// <summary>
        /// Vehicle's model
        /// </summary>
        string Model { get; }

        /// <summary>
        /// Year of the vehicle
        /// </summary>
        int VehicleYear { get; }

        /// <summary>
        /// Vehicle model year
        /// </summary>
        int ModelYear { get; }

        /// <summary>
        /// Flag checking if license plate is reused from previous car
        /// </summary>
        int ReusedLicensePlate { get; }

        /// <summary>
        /// Vehicle's origin
        /// </summary>
        string Origin { get; }

        /// <summary>
        /// Vehicle's Manufacturing Date
        /// </summary>
        string ManufacturingDate { get; }

        /// <summary>
        /// Vehicle's manufacturing country
        /// </summary>
        string ManufacturingCountry { get; }

        /// <summary>
        /// First date in traffic.
        /// </summary>
        DateTime FirstDateInTraffic { get; }

        /// <summary>
        /// Vehicle's first registration date
        /// </summary>
        DateTime FirstRegistrationDate { get; }
    }
}

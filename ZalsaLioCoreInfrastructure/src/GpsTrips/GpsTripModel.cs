/*
 * Holds one GPS trip row with start and stop coordinates and addresses, distance, category and
 * fee. It also holds the driver, the vehicle and an optional work order.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.GpsTrips
{
    public class GpsTripModel
    {
        public int Id { get; set; }
        /// <summary>
        /// Date is a string, while the start and stop times below are nullable DateTime values in
        /// UTC and local form.
        /// </summary>
        public string Date { get; set; }
        public decimal? Distance { get; set; }
        public decimal? LatitudeStart { get; set; }
        public decimal? LongitudeStart { get; set; }
        public decimal? LatitudeStop { get; set; }
        public decimal? LongitudeStop { get; set; }
        public string AddressStart { get; set; }
        public string AddressStop { get; set; }

        //Tidzoner
        public DateTime? StartUtc { get; set; }
        public DateTime? StopUtc { get; set; }
        public DateTime? StartLocal { get; set; }
        public DateTime? StopLocal { get; set; }

        public int? Category { get; set; }
        /// <summary>
        /// Fee, Distance and the coordinates are nullable decimals, so they can stay null when a
        /// trip lacks them.
        /// </summary>
        public decimal? Fee { get; set; }

        //External Mappning
        public string ExternalId { get; set; }
        public string ExternalSystem { get; set; }
        public string Comment { get; set; }

        //driver
        public int DriverId { get; set; }
        public string DriverUsername { get; set; }
        public string DriverExternalId { get; set; }

        //vehicle
        public int VehicleId { get; set; }
        public string VehicleLicensePlate { get; set; }
        public string VehicleName { get; set; }
        public string VehicleExternalReference { get; set; }
        public int? VehicleFuelType { get; set; }

        //Workorder
        public int? WorkorderId { get; set; }
        public string WorkorderExternalReference { get; set; }
    }
}

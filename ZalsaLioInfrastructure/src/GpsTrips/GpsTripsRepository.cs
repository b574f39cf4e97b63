/*
 * Reads and updates rows of the gps_summary table through a new database context, opened from the
 * configured connection string for each call and disposed at its end. One method returns a
 * company's vehicle trips changed since a given time, with vehicle, driver and work order data
 * joined in. The other writes an external id and system onto a single trip. No state is shared
 * between calls beyond the options object, so the methods need no call order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.GpsTrips;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.GpsTrips
{
    public class GpsTripsRepository : IGpsTripsRepository
    {
        private readonly ISystemOptions _systemOptions;

        public GpsTripsRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        /// <summary>
        /// Trips of the company's vehicles (resource type 5) modified at or after fetchFrom, with
        /// driver, vehicle and work order flattened in, oldest start first.
        /// </summary>
        public List<GpsTripModel> ListUpdatedTrips(DateTime fetchFrom, int companyId)
        {
            // The context is disposed when this block ends, so ToList must run inside it;
            // returning the deferred query would fail once enumerated.
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return (from trip in dbContext.gps_summary
                        join vehicle in dbContext.vehicle on trip.int_resource equals (int?)vehicle.id
                        join driver in dbContext.salesman on trip.int_salesman equals (int?)driver.id into drivers
                        from driver in drivers.DefaultIfEmpty()
                        join workorder in dbContext.Workorder on trip.int_workorder equals (int?)workorder.Id into workorders
                        from workorder in workorders.DefaultIfEmpty()
                        where trip.int_resourcetype == (int)ResourceType.Vehicle && vehicle.int_company == companyId && trip.time_modified >= fetchFrom
                        orderby trip.time_start
                        select new GpsTripModel
                        {
                            Id = trip.id,
                            Date = trip.time_date,
                            Distance = trip.dec_distance,
                            LatitudeStart = trip.dec_latitude_start,
                            LongitudeStart = trip.dec_longitude_start,
                            LatitudeStop = trip.dec_latitude_stop,
                            LongitudeStop = trip.dec_longitude_stop,
                            AddressStart = trip.str_address_start,
                            AddressStop = trip.str_address_stop,
                            StartUtc = trip.time_start,
                            StopUtc = trip.time_stop,
                            StartLocal = trip.time_local_start,
                            StopLocal = trip.time_local_stop,
                            Category = trip.int_category,
                            Fee = trip.dec_charge,
                            ExternalId = trip.str_external_id,
                            ExternalSystem = trip.str_external_system,
                            Comment = trip.str_comment,
                            DriverId = trip.int_salesman ?? 0,
                            DriverUsername = driver.str_username,
                            DriverExternalId = driver.str_external_id,
                            VehicleId = vehicle.id,
                            VehicleLicensePlate = vehicle.str_licenseplate,
                            VehicleName = vehicle.str_name,
                            VehicleExternalReference = vehicle.str_external_id,
                            VehicleFuelType = vehicle.int_fueltype,
                            WorkorderId = trip.int_workorder,
                            WorkorderExternalReference = workorder.ExternalReference
                        }).ToList();
            }
        }

        /// <summary>
        /// An unknown trip id returns without any change. The row is tracked from the query, so
        /// SaveChanges writes the two fields without an explicit state change.
        /// </summary>
        public void UpdateExternalFields(int tripId, string externalReference, string externalSystem)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var gpsTrip = dbContext.gps_summary.FirstOrDefault(t => t.id == tripId);
                if (gpsTrip == null)
                {
                    return;
                }
                
                // Both fields are overwritten with the given values as they stand, null included.
                gpsTrip.str_external_id = externalReference;
                gpsTrip.str_external_system = externalSystem;
                
                dbContext.SaveChanges();
            }
        }
    }
}

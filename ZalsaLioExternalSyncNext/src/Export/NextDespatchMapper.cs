/*
 * Turns a GPS trip, with a resource and fuel settings, into a despatch work order, and picks
 * measuring-method and transportation types by name. ToDespatch copies the description, IDs and
 * times from the trip, preferring local times over UTC. It then requires the resource to carry
 * both a measuring method and a transportation type, and sets fixed kilometre and hour units.
 * Operating time is worked out from the trip's start and stop only when the fuel is measured in
 * hours.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ZalsaLio.Core.Infrastructure.GpsTrips;
using ZalsaLio.ExternalSync.Next.ApiClient.Models;

namespace ZalsaLio.ExternalSync.Next.Export
{
    /// <summary>
    /// Fuel settings that ToDespatch copies onto the work order; MeasuredInHours decides whether
    /// OperatingTime is filled or left null.
    /// </summary>
    public class NextDespatchFuel
    {
        public int FuelTypeId { get; set; }
        public int ConsumptionItemUnitId { get; set; }
        public bool MeasuredInHours { get; set; }
    }

    public static class NextDespatchMapper
    {
        public static NextWorkorderDespatchBase ToDespatch(GpsTripModel trip, NextResource resource, int userId, NextDespatchFuel fuel)
        {
            var workorder = new NextWorkorderDespatchBase
            {
                Description = trip.Comment,
                PerformedDate = PerformedDate(trip),
                ResourceId = resource.Id,
                ResourceNo = resource.ResourceNo,
                StartDate = trip.StartLocal ?? trip.StartUtc,
                StopDate = trip.StopLocal ?? trip.StopUtc,
                PerformedUserId = userId,
                ExternalId = string.Format("{0}", trip.Id),
            };

            // A resource without a measuring method or transportation type makes the call throw
            // InvalidOperationException, so the partly filled work order is never returned.
            var measuringMethodId = resource.MeasuringMethodId;
            if (measuringMethodId == null)
                throw new System.InvalidOperationException(string.Format("Resource ID={0} has no measuring method.", resource.Id));

            workorder.MeasuringMethodId = measuringMethodId.Value;

            var transportationTypeId = resource.TransportationTypeId;
            if (transportationTypeId == null)
                throw new System.InvalidOperationException(string.Format("Resource ID={0} has no transportation type.", resource.Id));

            workorder.TransportationTypeId = transportationTypeId.Value;
            workorder.FuelTypeId = fuel.FuelTypeId;
            workorder.FuelConsumptionItemUnitId = fuel.ConsumptionItemUnitId;
            workorder.DistanceItemUnitId = NextItemUnitResolver.BuiltInKilometerId;
            workorder.OperatingTimeItemUnitId = NextItemUnitResolver.BuiltInHourId;
            workorder.Distance = trip.Distance;
            // Not measured in hours, or no complete start/stop pair, leaves OperatingTime null.
            workorder.OperatingTime = fuel.MeasuredInHours ? OperatingHours(trip) : null;

            return workorder;
        }

        /// <summary>
        /// Takes the stop time, local first and UTC if local is missing, as an invariant yyyy-MM-dd
        /// string; when both are null the trip's own Date string is returned as it is.
        /// </summary>
        public static string PerformedDate(GpsTripModel trip)
        {
            var date = trip.StopLocal ?? trip.StopUtc;
            if (date == null)
                return trip.Date;

            return date.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        public static NextNamedType FindStandardEstimate(IEnumerable<NextNamedType> measuringMethodTypes)
        {
            // Trimmed, case-insensitive substring match; the first match in enumeration order
            // wins, and null is returned when none matches.
            return measuringMethodTypes.FirstOrDefault(t => Normalize(t.Name).Contains("standard"));
        }

        public static NextNamedType FindRoadTransportation(IEnumerable<NextNamedType> transportationTypes)
        {
            // Matches either "road" or "väg" in the normalized name; first match wins, else null.
            return transportationTypes.FirstOrDefault(t => Normalize(t.Name).Contains("road") || Normalize(t.Name).Contains("väg"));
        }

        /// <summary>
        /// Uses the UTC pair when both are set, otherwise the local pair; a pair with one side
        /// missing on each gives null. The result is rounded to two decimals, e.g. 90 minutes gives
        /// 1.5 and 20 minutes gives 0.33.
        /// </summary>
        private static double? OperatingHours(GpsTripModel trip)
        {
            if (trip.StartUtc != null && trip.StopUtc != null)
                return Math.Round((trip.StopUtc.Value - trip.StartUtc.Value).TotalHours, 2);

            if (trip.StartLocal != null && trip.StopLocal != null)
                return Math.Round((trip.StopLocal.Value - trip.StartLocal.Value).TotalHours, 2);

            return null;
        }

        /// <summary>
        /// Null names become empty so the Contains checks never see null.
        /// </summary>
        private static string Normalize(string name)
        {
            return (name ?? string.Empty).Trim().ToLowerInvariant();
        }
    }
}

/*
 * Lists a company's trips updated since a point in time, and records a trip's external reference
 * and system by trip id.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.GpsTrips
{
    public interface IGpsTripsRepository
    {
        List<GpsTripModel> ListUpdatedTrips(DateTime fetchFrom, int companyId);
        void UpdateExternalFields(int tripId, string externalReference, string externalSystem);
    }
}

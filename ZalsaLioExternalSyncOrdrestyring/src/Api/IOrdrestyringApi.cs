/*
 * Contract for the GraphQL service calls: paged reads of cases, users and GPS trips, plus writes
 * that create or relink trips and set a user hash.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Ordrestyring.Api
{
    public interface IOrdrestyringApi
    {
        IEnumerable<CasesResponse.Case> Cases(DateTime fetchFrom);
        IEnumerable<User> Users(DateTime fetchFrom);
        IEnumerable<OsTrip> Trips(IEnumerable<int> Ids);
        void ExportGpsTrips(MelroroTrip[] trip);
        void UpdateGpsTrips(IEnumerable<OsTrip> trip);
        void ExportUserHash(int id, string hash);
    }
}

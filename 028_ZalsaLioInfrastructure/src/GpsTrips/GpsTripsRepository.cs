using System.Linq;
using ZalsaLio.Core.Infrastructure.GpsTrips;
using ZalsaLio.Core.SharedKernel.Configuration;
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
                
                gpsTrip.str_external_id = externalReference;
                gpsTrip.str_external_system = externalSystem;
                
                dbContext.SaveChanges();
            }
        }
    }
}

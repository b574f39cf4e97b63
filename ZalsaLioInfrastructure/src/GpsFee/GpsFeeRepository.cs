/*
 * Writes imported GPS fee data to SQL Server, opening a new Entity Framework context from the
 * configured connection string for each call and disposing it before returning. Both import
 * methods find an existing row by a natural key or build a new one, copy the incoming values, mark
 * it Added or Modified depending on whether its id is still zero, and save.
 */
using System.Linq;
using ZalsaLio.Core.Infrastructure.GpsFee;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System.Data.Entity;

namespace ZalsaLio.Infrastructure.GpsFee
{
    public class GpsFeeRepository : IGpsFeeRepository
    {
        private readonly ISystemOptions _systemOptions;

        public GpsFeeRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void ImportWaypoint(IWaypointDto dto)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // A waypoint is matched on external system plus external reference. Fee id, number
                // and the stored latitude and longitude are set only when the row is created, so
                // later imports leave them unchanged.
                var wp = dbContext.gps_fee_waypoint.FirstOrDefault(x => x.str_external_system == dto.ExternalSystem && x.str_external_reference == dto.ExternalReference) ?? new gps_fee_waypoint
                {
                    int_gps_fee = dto.GpsFeeId,
                    int_number = dto.Number,
                    str_external_system = dto.ExternalSystem,
                    str_external_reference = dto.ExternalReference,
                    dec_latitude = dto.Latitude,
                    dec_longitude = dto.Longitude
                };

                // Only the imported coordinates are overwritten on every import, so they always
                // hold the last received position.
                wp.dec_imported_latitude = dto.Latitude;
                wp.dec_imported_longitude = dto.Longitude;

                // An id of zero means the entity has never been saved, so it is inserted; a found
                // row is marked Modified, which writes all of its columns.
                dbContext.Entry(wp).State = wp.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                dbContext.SaveChanges();
            }
        }

        public void ImportCharges(IChargesDto dto)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // All charges for this fee and waypoint are loaded once, so each incoming charge
                // is matched in memory instead of by one query per item.
                var charges = dbContext.gps_fee_charge.Where(x => x.int_gps_fee == dto.GpsFeeId && x.int_gps_waypoint == dto.GpsWaypoint).ToList();
                foreach (IChargeDto chargeDto in dto.Charges)
                {
                    // A charge is identified by its weekdays, start time and price list. The cast
                    // lets the price list be compared with the nullable column.
                    var charge = charges.FirstOrDefault(x => x.int_weekdays == chargeDto.WeekDays && x.str_starttime == chargeDto.StartTime && x.int_pricelist == (int?)chargeDto.PriceList) ?? new gps_fee_charge
                    {
                        int_gps_fee = dto.GpsFeeId,
                        int_gps_waypoint = dto.GpsWaypoint,
                        int_weekdays = chargeDto.WeekDays,
                        str_starttime = chargeDto.StartTime,
                        int_pricelist = (int?)chargeDto.PriceList
                    };

                    charge.dec_charge = chargeDto.Charge;

                    dbContext.Entry(charge).State = charge.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                }

                // A single SaveChanges call writes every insert and update after the loop
                // finishes.
                dbContext.SaveChanges();
            }
        }

        public void ImportFee(IFeeDto dto)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
            }
        }
    }
}

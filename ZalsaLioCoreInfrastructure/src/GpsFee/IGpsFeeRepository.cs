/*
 * Declares GPS fee imports as three separate calls: waypoints, charge batches and the fee itself.
 * Waypoints and charge batches each reference a GpsFeeId. Each charge has an amount, a weekday
 * value, a start time as text and an optional price list.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.GpsFee
{
    public interface IGpsFeeRepository
    {
        void ImportWaypoint(IWaypointDto model);
        void ImportCharges(IChargesDto model);
        void ImportFee(IFeeDto model);
    }
    
    public interface IWaypointDto
    {
        int? GpsFeeId { get; }
        int? Number { get; }
        decimal? Latitude { get; }
        decimal? Longitude { get; }
        string ExternalSystem { get; }
        string ExternalReference { get; }
    }

    public interface IChargesDto
    {
        int? GpsFeeId { get; }
        int? GpsWaypoint { get; }
        IEnumerable<IChargeDto> Charges { get; }
    }

    public interface IChargeDto
    {
        decimal? Charge { get; }
        int? WeekDays { get; }
        string StartTime { get; }
        GpsChargePriceList? PriceList { get; }
    }
}

/*
 * Imports GPS fee data through the repository. Waypoints are wrapped in WayPointDto and fees in
 * FeeDto before each is passed to its matching repository call.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.GpsFee;
using ZalsaLio.Core.Services.GpsFee;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.GpsFee
{
    public class GpsFeeService : IGpsFeeService
    {

        private readonly IGpsFeeRepository _gpsFeeRepository;

        public GpsFeeService(IGpsFeeRepository gpsFeeRepository)
        {
            _gpsFeeRepository = gpsFeeRepository;
        }

        public void ImportWaypoint(IWaypointModel model)
        {
            _gpsFeeRepository.ImportWaypoint(new WayPointDto(model));
        }

        public void ImportCharges(IEnumerable<IChargeModel> models)
        {
        }

        public void ImportFee(IFeeModel model)
        {
            _gpsFeeRepository.ImportFee(new FeeDto(model));
        }
    }

    /// <summary>
    /// Forwards each read to the wrapped waypoint model, so the values are those of the model at
    /// the moment the repository reads them.
    /// </summary>
    public class WayPointDto : IWaypointDto
    {
        private readonly IWaypointModel _model;

        public WayPointDto(IWaypointModel model)
        {
            _model = model;
        }

        /// <summary>
        /// All fields are nullable and passed through as is; latitude and longitude get no range
        /// check here.
        /// </summary>
        public int? GpsFeeId => _model.GpsFeeId;

        public int? Number => _model.Number;

        public decimal? Latitude => _model.Latitude;

        public decimal? Longitude => _model.Longitude;

        public string ExternalSystem => _model.ExternalSystem;

        public string ExternalReference => _model.ExternalReference;
    }

    public class ChargesDto : IChargesDto
    {
        public int? GpsFeeId { get; }

        public int? GpsWaypoint { get; }

        public IEnumerable<IChargeDto> Charges { get; }
        public ChargesDto()
        {
        }
    }

    public class ChargeDto : IChargeDto
    {
        public ChargeDto(IChargeModel model)
        {
        }

        public decimal? Charge { get; }

        public int? WeekDays { get; }

        public string StartTime { get; }

        public GpsChargePriceList? PriceList { get; }
    }

    public class FeeDto : IFeeDto
    {
        public FeeDto(IFeeModel model)
        {
        }
    }
}

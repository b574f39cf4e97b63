/*
 * Declares GPS fee import. The charge and fee models declare no members, so ImportCharges and
 * ImportFee accept any implementing type. Only the waypoint model carries fields, with nullable
 * numbers and two strings.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.GpsFee;

public interface IChargeModel
{
}

public interface IFeeModel
{
}

public interface IGpsFeeService
{
    void ImportWaypoint(IWaypointModel model);
    void ImportCharges(IEnumerable<IChargeModel> models);
    void ImportFee(IFeeModel model);
}

public interface IWaypointModel
{
    int? GpsFeeId { get; }
    int? Number { get; }
    decimal? Latitude { get; }
    decimal? Longitude { get; }
    string ExternalSystem { get; }
    string ExternalReference { get; }
}

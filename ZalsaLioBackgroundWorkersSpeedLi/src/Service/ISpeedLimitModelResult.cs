/*
 * Service-side speed limit for one gps row, identified by that row's Id.
 */
namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Service
{
    public interface ISpeedLimitModelResult
    {
        long Id { get; }
        int SpeedLimit { get; }
    }
}

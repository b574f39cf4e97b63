/*
 * Speed limit found for one coordinate, tied back to it by the coordinate's Id.
 */
namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Api
{
    public interface ISpeedLimitDtoResult
    {
        long Id { get; }
        int SpeedLimit { get; }
    }
}

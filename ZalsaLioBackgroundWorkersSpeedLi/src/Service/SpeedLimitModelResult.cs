/*
 * Wraps an Api speed limit result as a service-layer result by forwarding Id and SpeedLimit to the
 * wrapped object on each read, which is the type SetSpeedLimits accepts.
 */
using ZalsaLio.BackgroundWorkers.SpeedLimit.Api;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Service
{
    public class SpeedLimitModelResult : ISpeedLimitModelResult
    {
        private readonly ISpeedLimitDtoResult _speedLimitDtoResult;

        public SpeedLimitModelResult(ISpeedLimitDtoResult speedLimitDtoResult)
        {
            _speedLimitDtoResult = speedLimitDtoResult;
        }

        public long Id => _speedLimitDtoResult.Id;
        public int SpeedLimit => _speedLimitDtoResult.SpeedLimit;
    }
}

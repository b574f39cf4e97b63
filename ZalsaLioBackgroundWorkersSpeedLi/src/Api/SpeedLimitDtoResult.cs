/*
 * Mutable holder of one coordinate's Id and its speed limit, built by SpeedLimitApi after the
 * procedure's return value parses.
 */
namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Api
{
    public class SpeedLimitDtoResult : ISpeedLimitDtoResult
    {
        public SpeedLimitDtoResult(long id, int speedlimit)
        {
            Id = id;
            SpeedLimit = speedlimit;
        }

        public long Id { get; set; }
        public int SpeedLimit { get; set; }
    }
}

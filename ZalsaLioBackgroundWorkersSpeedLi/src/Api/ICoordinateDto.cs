/*
 * Read-only coordinate with an Id, given to the speed limit lookup, which keys each result by that
 * Id.
 */
namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Api
{
    public interface ICoordinateDto
    {
        long Id { get; }
        decimal Longitude { get; }
        decimal Latitude { get; }
    }
}

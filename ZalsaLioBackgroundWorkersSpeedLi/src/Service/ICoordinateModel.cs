/*
 * Service-side view of a coordinate: its row id and position.
 */
namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Service
{
    public interface ICoordinateModel
    {
        long Id { get; }
        decimal Longitude { get; }
        decimal Latitude { get; }
    }
}

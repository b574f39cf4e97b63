/*
 * Coordinate row read from the gps table, holding its id, latitude and longitude; the constructor
 * takes longitude before latitude.
 */
namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Service
{
    public class CoordinateModel : ICoordinateModel
    {
        public CoordinateModel(long id, decimal longitude, decimal latitude)
        {
            Id = id;
            Longitude = longitude;
            Latitude = latitude;
        }

        public long Id { get; set; }
        public decimal Longitude { get; set; }
        public decimal Latitude { get; set; }
    }
}

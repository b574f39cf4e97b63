/*
 * Waypoint as sent in the query, with `Time` holding seconds since the first waypoint rather than
 * a `DateTime`. Its three property names become the JSON keys of each entry in `Waypointlist`.
 */
namespace Evdatix.Models
{
    public class CoordinateWithOffset
    {
        public CoordinateWithOffset(double Latitude, double Longitude, int SecondsOffset) 
        { 
            this.Latitude   = Latitude; 
            this.Longitude  = Longitude;
            this.Time       = SecondsOffset;
        }
 
        public double Latitude  { get; }
        public double Longitude { get; }
        public int Time       { get; }
    }
}

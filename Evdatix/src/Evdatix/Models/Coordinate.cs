/*
 * Immutable waypoint with an absolute time. `CalculateEvdatix` treats the first waypoint's `Time`
 * as UTC, and each later time is subtracted from it to get its offset.
 */
using System;
 
namespace Evdatix.Models
{
    public class Coordinate
    {
        public Coordinate(double Latitude, double Longitude, DateTime Time)
        {
            this.Latitude = Latitude;
            this.Longitude = Longitude;
            this.Time = Time;
        }
 
        public double Latitude { get; }
        public double Longitude { get; }
        public DateTime Time { get; }
    }
}

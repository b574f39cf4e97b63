/*
 * Plain data holder for one GPS reading: position, altitude, speed and heading, plus identifiers
 * and a timestamp. Its lowercase property names become the JSON keys when LogFileSender serializes
 * positions.
 */
using System;

namespace Melroro.Zennoto.Entities
{
    public class GPSPosition
    {
        public double longitude { get; set; }
        public double latitude { get; set; }
        public double altitude { get; set; }
        public double speed { get; set; }
        public double heading { get; set; }
        public string vehicleId { get; set; }
        public string userId { get; set; }
        public string externalId { get; set; }
        public DateTime timestamp { get; set; }
        public string customerId { get; set; }
        public string extraInfo { get; set; }
    }
}

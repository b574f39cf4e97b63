using System;

namespace ZalsaLio.ExternalSync.Zennoto.Entities
{
/// <summary>
/// Definition of all the required information
/// that zennoto require
/// we are not using all the required fields but
/// maybe later will need.
/// </summary>
    public class GPSPosition
    {
        /// <summary>
        /// Service.Add fills only position, speed, heading, vehicle and timestamp; the others
        /// serialize as 0 or null.
        /// </summary>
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

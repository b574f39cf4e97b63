using ZalsaLio.ExternalSync.Zennoto.Entities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zennoto
{
    /// <summary>
    /// Store for gps positions
    /// </summary>
    public class Store
    {
        private readonly List<GPSPosition> _gpsPositions;
        private readonly object _lock = new object();
        private const int VALID_IN_SECONDS = 90;
        /// <summary>
        /// Speed must be strictly greater, so a reading of exactly 1 is filtered out.
        /// </summary>
        private const double MINUMUM_SPEED = 1;

        public Store()
        {
            _gpsPositions = new List<GPSPosition>();
        }

        public void Add(GPSPosition gpsPosition)
        {
            lock (_lock)
            {
                _gpsPositions.Add(gpsPosition);
            }
        }

        /// <summary>
        /// returns the stored positions that pass the timestamp and speed checks and empties the store
        /// </summary>
        /// <returns>list of valid gpsPosition</returns>
        public List<GPSPosition> FetchValidPosition()
        {
            // copy the list and clear it since we need to wait for new data
            List<GPSPosition> copyList = new List<GPSPosition>();
            // Copy and clear under the lock so Add waits only for the swap; filtering runs outside
            // the lock.
            lock (_lock)
            {
                copyList.AddRange(_gpsPositions);
                // Rejected positions are discarded along with the rest, not kept for a later
                // round.
                _gpsPositions.Clear();
            }

            // return valid positions
            return copyList.Where(x => DateTime.UtcNow > x.timestamp.AddSeconds(TimeSpan.FromSeconds(-VALID_IN_SECONDS).TotalSeconds) && DateTime.UtcNow < x.timestamp.AddSeconds(VALID_IN_SECONDS) && x.speed > MINUMUM_SPEED).ToList();
        }
    }
}

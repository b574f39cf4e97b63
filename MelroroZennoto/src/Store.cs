/*
 * Buffers GPS positions added from any thread. Each fetch takes the whole buffer at once and
 * filters it by age and speed.
 */
using Melroro.Zennoto.Entities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Melroro.Zennoto
{
    public class Store
    {
        /// <summary>
        /// Shared buffer. Every access locks on the list itself.
        /// </summary>
        private readonly List<GPSPosition> _gpsPositions;

        private const int VALID_IN_SECONDS = 90;

        private const double MINUMUM_SPEED = 1;

        public Store()
        {
            _gpsPositions = new List<GPSPosition>();
        }

        public void Add(GPSPosition gpsPosition)
        {
            lock (_gpsPositions)
            {
                _gpsPositions.Add(gpsPosition);
            }
        }

        public List<GPSPosition> FetchValidPosition()
        {
            var gpsPositions = new List<GPSPosition>();
            // Copying and clearing under one lock hands each position out at most once. Positions
            // the filter below rejects are dropped as well.
            lock (_gpsPositions)
            {
                gpsPositions.AddRange(_gpsPositions);

                _gpsPositions.Clear();
            }

            // TimeSpan.FromSeconds(-90).Seconds is -30, the seconds part, so the first test keeps
            // timestamps less than 30 s ahead of UTC now. The second keeps those under 90 s old,
            // and speed must exceed 1.
            return gpsPositions.Where(x => DateTime.UtcNow > x.timestamp.AddSeconds(TimeSpan.FromSeconds(-VALID_IN_SECONDS).Seconds) && DateTime.UtcNow < x.timestamp.AddSeconds(VALID_IN_SECONDS) && x.speed > MINUMUM_SPEED).ToList();
        }
    }
}

/*
 * Wraps a list of GPS positions so that JSON serialization nests them under a "positions" key.
 */
using Melroro.Zennoto.Entities;
using System.Collections.Generic;

namespace Melroro.Zennoto
{
    public class SendModel
    {
        public List<GPSPosition> positions { get; set; }

        public SendModel(List<GPSPosition> gpsPositions)
        {
            this.positions = gpsPositions;
        }
    }
}

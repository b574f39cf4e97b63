/*
 * Wraps a batch of positions so that serializing it gives an object with a positions array, the
 * body both senders write.
 */
using ZalsaLio.ExternalSync.Zennoto.Entities;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zennoto
{
    /// <summary>
    /// data model required from zennoto
    /// </summary>
    public class SendModel
    {
        public List<GPSPosition> positions { get; set; }

        public SendModel(List<GPSPosition> gpsPositions)
        {
            positions = gpsPositions;
        }
    }
}

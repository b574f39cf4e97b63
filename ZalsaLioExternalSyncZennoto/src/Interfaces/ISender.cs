/*
 * Contract for senders whose Start runs the loop that exports positions.
 */
using ZalsaLio.ExternalSync.Zennoto.Entities;

namespace ZalsaLio.ExternalSync.Zennoto.Interfaces
{
    public interface ISender
    {
        void Start();
    }
}

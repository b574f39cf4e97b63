/*
 * External system record. Inside this namespace the name shadows the System namespace, which is
 * why other files write global::System.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
    public class System
    {
        public int systemId { get; set; }
        public string systemName { get; set; }
    }
}

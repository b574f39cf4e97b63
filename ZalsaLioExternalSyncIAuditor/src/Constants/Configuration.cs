/*
 * Holds the fixed name that identifies the iauditor sync system.
 */
namespace ZalsaLio.ExternalSync.IAuditor.Constants
{
    public class Configuration
    {
        public const string SYNC_SYSTEM_NAME = "iauditor";
    }
}

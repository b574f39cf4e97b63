/*
 * Holds the fallback external system name that the export config uses when no name is configured.
 */
namespace ZalsaLio.ExternalSync.Estatelogs.Constants
{
    public class Configuration
    {
        public const string SYNC_STSTEM_NAME = "Estatelogs";
    }
}

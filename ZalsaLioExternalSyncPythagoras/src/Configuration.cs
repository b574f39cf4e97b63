/*
 * Holds the one system name shared by the import mapping, the export model and the query.
 */
namespace ZalsaLio.ExternalSync.Pythagoras
{
    public class Configuration
    {
        public const string SYNC_SYSTEM_NAME = "pythagoras";    
    }
}

/*
 * Holds the system name that ProjectExportModel reports as ExternalSystem.
 */
namespace ZalsaLio.ExternalSync.Briterix.Constants {
    public class Configuration {
        public const string SYNC_SYSTEM_NAME = "Briterix";
    }
}

// ReSharper disable All - This is only constants

namespace ZalsaLio.ExternalSync.Zendesk.Constants
{
    public class Configuration
    {
        /// <summary>
        /// Lowercase system name given to the project export as ExternalSystem.
        /// </summary>
        public const string SYNC_SYSTEM_NAME = "zendesk";
    }
}

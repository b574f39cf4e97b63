/*
 * Holds BATCH, the most rows Import.Article inserts, and separately updates, per run.
 */
namespace ZalsaLio.ExternalSync.Upsales
{
    public class GlobalSettings
    {
        #region Constants

        public const int BATCH = 100; // Sync limit pr call

        #endregion

        #region Constructors and Destructors

        public GlobalSettings()
        {
        }

        #endregion
    }
}

/*
 * Routes one sync config to the import routine that matches its resource type, passing the
 * connection string and config through unchanged.
 */
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Upsales
{
    public class SyncHandler
    {
        #region Constants

        public const string SYNC_SYSTEM_NAME = "Upsales";

        #endregion

        #region Public Methods and Operators

        /// <summary>
        /// int_resourcetype.Value throws InvalidOperationException when the column is null. A
        /// resource type outside the four cases below falls through the switch, and nothing runs.
        /// </summary>
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            switch ((ResourceType)syncConfig.int_resourcetype.Value)
            {
                case ResourceType.ArticleImport:
                    Import.Article.Run(dsn, syncConfig);
                    break;
                case ResourceType.MelroroArticleImport:
                    Import.MelroroArticle.Run(dsn, syncConfig);
                    break;
                case ResourceType.ProjectAndOrderImport:
                    Import.ProjectAndOrder.Run(dsn, syncConfig);
                    break;
                case ResourceType.CustomerImport:
                    Import.Customer.Run(dsn, syncConfig);
                    break;
            }
        }

        #endregion
    }
}

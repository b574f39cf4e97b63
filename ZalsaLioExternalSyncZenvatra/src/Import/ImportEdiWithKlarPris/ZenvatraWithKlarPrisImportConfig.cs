/*
 * Gives the numbered parameters of a stored sync config the names this import reads and passes the
 * same config on to the base class.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ExternalSyncConfig = ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig;

using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris
{
    public class ZenvatraWithKlarPrisImportConfig : BaseExternalSyncConfig, IEdiWithArticleImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ZenvatraWithKlarPrisImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        /// <summary>
        /// Folder comes from Parameter2 and CustomerNumber from Parameter1; the KlarPris token, key
        /// and URL use Parameter9 to Parameter11.
        /// </summary>
        public string Folder => _syncConfig.Parameter2;
        public string CustomerNumber => _syncConfig.Parameter1;
        /// <summary>
        /// Parameter6 is converted with the ToBoolean string extension.
        /// </summary>
        public bool SkipArticleUnitMatch => _syncConfig.Parameter6.ToBoolean();
        public string KlarPrisApiKey => _syncConfig.Parameter10;
        public string KlarPrisToken => _syncConfig.Parameter9;
        public string KlarPrisUrl => _syncConfig.Parameter11;
        /// <summary>
        /// The config's own Id, which Run passes to CheckFileHelper with each file.
        /// </summary>
        public int SyncId => _syncConfig.Id;
    }
}

/*
 * Wraps a sync record as import settings that read the customer number, folder and nullable
 * supplier number from Parameter1 to Parameter3 and never allow skipping the article unit match.
 */
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Copiax.EdiNote
{
    public class CopiaxEdiImportConfig : BaseExternalSyncConfig, IEdiImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public CopiaxEdiImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string Folder => _syncConfig.Parameter2;
        public int? SupplierNumber => _syncConfig.Parameter3.ToNullableInt();
        public string CustomerNumber => _syncConfig.Parameter1;
        /// <summary>
        /// Fixed to false and not read from the record, so article units are always matched for
        /// this supplier.
        /// </summary>
        public bool SkipArticleUnitMatch => false;
        public int SyncId => _syncConfig.Id;
    }
}

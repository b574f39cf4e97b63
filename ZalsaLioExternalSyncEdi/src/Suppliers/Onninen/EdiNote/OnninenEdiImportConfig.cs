/*
 * Presents an external-sync record as Onninen import settings. Parameter1, Parameter2 and
 * Parameter3 give customer number, folder and a nullable-int supplier number, and Id gives SyncId.
 * SkipArticleUnitMatch is fixed at false, and each property rereads the stored record.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Onninen.EdiNote
{
    public class OnninenEdiImportConfig : BaseExternalSyncConfig, IEdiImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;
        public string CustomerNumber => _syncConfig.Parameter1;
        public string Folder => _syncConfig.Parameter2;
        public int? SupplierNumber => _syncConfig.Parameter3.ToNullableInt();
        public bool SkipArticleUnitMatch => false;
        public int SyncId => _syncConfig.Id;
        public OnninenEdiImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
    }
}

/*
 * Presents one external sync record as EDI import settings by mapping its generic parameter slots:
 * Parameter1 is the customer number, Parameter2 the folder, Parameter3 the supplier number and
 * Parameter6 the unit-match switch.
 */
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Bevego.EdiNote
{
    public class BevegoEdiImportConfig : BaseExternalSyncConfig, IEdiImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public string Folder => _syncConfig.Parameter2;
        /// <summary>
        /// Every property reads the wrapped record on each access rather than copying it at
        /// construction, so the values track that record.
        /// </summary>
        public int? SupplierNumber => _syncConfig.Parameter3.ToNullableInt();
        public string CustomerNumber => _syncConfig.Parameter1;
        public bool SkipArticleUnitMatch => _syncConfig.Parameter6.ToBoolean();
        public int SyncId => _syncConfig.Id;

        public BevegoEdiImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
    }
}

/*
 * Maps the generic sync record's parameters onto the Elektroskandia EDI import settings.
 * Parameter1 is the customer number, Parameter2 the folder and Parameter3 the supplier number,
 * parsed to a nullable int. Article unit matching is never skipped.
 */
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elektroskandia.EdiNote
{
    public class ElektroskandiaEdiImportConfig : BaseExternalSyncConfig, IEdiImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ElektroskandiaEdiImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig) => _syncConfig = syncConfig;

        public string CustomerNumber => _syncConfig.Parameter1;

        public string Folder => _syncConfig.Parameter2;

        public int? SupplierNumber => _syncConfig.Parameter3.ToNullableInt();

        public bool SkipArticleUnitMatch => false;

        public int SyncId => _syncConfig.Id;
    }
}

/*
 * Maps a sync record to import settings: customer number from Parameter1, folder from Parameter2,
 * nullable supplier number from Parameter3 and the unit-match skip flag from Parameter6.
 */
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System.IO.Abstractions;
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using Ardalis.GuardClauses;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Dahl.EdiNote
{
    public class DahlEdiImportConfig : BaseExternalSyncConfig, IEdiImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public string CustomerNumber => _syncConfig.Parameter1;

        public string Folder => _syncConfig.Parameter2;

        public int? SupplierNumber => _syncConfig.Parameter3.ToNullableInt();

        /// <summary>
        /// Read live through ToBoolean on each access, as are the other properties, so nothing is
        /// cached from construction.
        /// </summary>
        public bool SkipArticleUnitMatch => _syncConfig.Parameter6.ToBoolean();
        public int SyncId => _syncConfig.Id;

        public DahlEdiImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
    }
}

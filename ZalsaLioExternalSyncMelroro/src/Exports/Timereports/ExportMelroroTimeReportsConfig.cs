/*
 * Maps the generic ExternalSyncConfig parameter slots to named settings for the time-report
 * export. Slots one to three give the database connection pieces, four the source system name,
 * five the default salesman and six the name sent as the exporting system.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using System;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Melroro.Exports.Timereports
{
    public class ExportMelroroTimeReportsConfig : BaseExternalSyncConfig, IExportMelroroTimeReportsConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public string Api => _syncConfig.Parameter1;
        public string Username => _syncConfig.Parameter2;
        public string Password => _syncConfig.Parameter3;
        public string ExternalMelroroSystemName => string.IsNullOrEmpty(_syncConfig.Parameter4) ? "Melroro" : _syncConfig.Parameter4!;
        public string ExportAsSystemName => _syncConfig.Parameter6;
        public int? DefaultTimereportSalesmanId => _syncConfig.Parameter5.ToNullableInt();

        /// <summary>
        /// Uses the last sync time, else the config's creation time, else DateTime.MinValue; a
        /// config that has never synced therefore starts from the moment it was created.
        /// </summary>
        public override DateTime FetchFrom => _syncConfig.Sync ?? _syncConfig.Created ?? DateTime.MinValue;

        public ExportMelroroTimeReportsConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
    }
}

using System.Collections.Generic;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Melroro.Exports.WorkorderStatus
{
    /// <summary>
    /// Maps the generic parameter slots to named settings. An empty Parameter4 falls back to
    /// "Melroro", and Parameter7 holds the dynamic query text.
    /// </summary>
    public class ExportMelroroWorkorderStatusConfig : BaseExternalSyncConfig, IExportMelroroWorkorderStatusConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public string Api => _syncConfig.Parameter1;
        public string Username => _syncConfig.Parameter2;
        public string Password => _syncConfig.Parameter3;
        public string ExternalMelroroSystemName => string.IsNullOrEmpty(_syncConfig.Parameter4) ? "Melroro" : _syncConfig.Parameter4!;
        public IEnumerable<DynamicQuery> Queries => DynamicQuery.CreateQueriesFromString(_syncConfig.Parameter7);

        public ExportMelroroWorkorderStatusConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
    }
}

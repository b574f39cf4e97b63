/*
 * Exposes the generic sync config's raw parameters under export names: Parameter1 is the base URL
 * and Parameter2 the bearer token.
 */
using System.Collections.Generic;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.IAuditor.Exports
{
    public class ExportOrderConfig : BaseExternalSyncConfig, IExportOrderConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ExportOrderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string Url => _syncConfig.Parameter1;
        public string Token => _syncConfig.Parameter2;
        /// <summary>
        /// A missing company reads as 0.
        /// </summary>
        public int Company => _syncConfig.Company.GetValueOrDefault();

        /// <summary>
        /// Fixed value, matched against each work order's external system when the export is
        /// filtered.
        /// </summary>
        public string ExternalSystem => "iauditor";
    }
}

/*
 * Reads export settings from the generic sync config record. The URL comes from Parameter1, the
 * token from Parameter2, and the project queries from Parameter7.
 */
using System.Collections.Generic;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.ExternalSync.Briterix.Exports.Project
{
    public class ExportProjectConfig : BaseExternalSyncConfig, IExportProjectConfig
    {
        private IEnumerable<DynamicQuery> _queries;

        public override bool Resync => false;
        public string Url => _config.Parameter1;
        public string Token => _config.Parameter2;
        /// <summary>
        /// Parsed on first access and cached. A null parse result is not cached and is parsed again
        /// on the next access.
        /// </summary>
        public IEnumerable<DynamicQuery> Queries => _queries ?? (_queries = DynamicQuery.ReadQueriesFromString(_config.Parameter7));

        private readonly ExternalSyncConfig _config;

        public ExportProjectConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _config = syncConfig;
        }
    }
}

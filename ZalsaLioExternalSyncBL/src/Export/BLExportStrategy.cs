/*
 * Routes one export model to the first registered IBLExportFactory whose AppliesTo accepts it. It
 * wraps the sync config in an ExportSyncConfig and runs the provider that factory creates.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export
{
    public class BLExportStrategy : IBLExportStrategy
    {
        private readonly IBLExportFactory[] _factories;

        /// <summary>
        /// Both project factories report PROJECT, so this sequence can contain the same type more
        /// than once.
        /// </summary>
        public IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes => _factories.Select(x=>x.ExternalSyncObjectType);

        public BLExportStrategy(IBLExportFactory[] factories)
        {
            _factories = factories;
        }

        public IExternalSyncExportResult Execute(ExternalSyncConfig syncConfig, IExternalSyncModelResult model)
        {
            var provider = _factories.FirstOrDefault(x => x.AppliesTo(model));
            var config = new ExportSyncConfig(syncConfig);

            // Returns null when no factory applies.
            return provider?.Create(config).Execute(model);
        }
    }
}

/*
 * Sends a model to the first injected factory whose AppliesTo accepts it, wraps the sync config in
 * ExportSyncConfig, and runs the exporter that factory creates.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export
{
    public class VismaEEkonomiExportStrategy : IVismaEEkonomiExportStrategy
    {
        private readonly IVismaEEkonomiExportFactory[] _factories;

        /// <summary>
        /// Lists the object type of every injected factory in array order, including any
        /// duplicates.
        /// </summary>
        public IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes =>
            _factories.Select(x => x.ExternalSyncObjectType);

        public VismaEEkonomiExportStrategy(IVismaEEkonomiExportFactory[] factories)
        {
            _factories = factories;
        }

        public IExternalSyncExportResult Execute(ExternalSyncConfig syncConfig, IExternalSyncModelResult model)
        {
            // When several factories match, array order decides which one runs; when none match,
            // factory is null and Execute returns null instead of throwing.
            var factory = _factories.FirstOrDefault(x => x.AppliesTo(model));
            var config = new ExportSyncConfig(syncConfig);
            return factory?.Create(config).Execute(model);
        }
    }
}

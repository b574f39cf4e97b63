/*
 * Lets the sync framework select and build the Momentum folder import. AppliesTo matches a config
 * by resource type, and Create wraps that config in a new ImportWorkorder with the injected
 * services.
 */
using System.Collections.Generic;
using System.IO.Abstractions;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Momentum.Import
{
    public class ImportWorkorderFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger<ImportWorkorder> _logger;

        public ImportWorkorderFactory(IFileSystem fileSystem, IWorkorderImportService workorderImportService, ILogger<ImportWorkorder> logger)
        {
            _fileSystem = fileSystem;
            _workorderImportService = workorderImportService;
            _logger = logger;
        }
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // A null ResourceType compares as 0, so it matches only if ImportMomentumWorkorder
            // itself is 0.
            return (int)ExternalSyncType.ImportMomentumWorkorder == externalSyncConfig.ResourceType.GetValueOrDefault();
        }

        /// <summary>
        /// Each call gives a new importer; only the file system, import service and logger are
        /// shared between them.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            return new ImportWorkorder(new ImportWorkorderConfig(syncConfig), _fileSystem, _workorderImportService, _logger);
        }
    }
}

/*
 * Plugs the workorder export into the external-sync framework. AppliesTo picks configs whose
 * resource type matches ExportWorkorder. Create wraps a matching config and builds a fresh
 * ExportWorkorder that shares the factory's file system and workorder service.
 */
using System.IO.Abstractions;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
    public class ExportWorkorderFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IWorkorderService _workorderService;

        public ExportWorkorderFactory(IFileSystem fileSystem, IWorkorderService workorderService)
        {
            _fileSystem = fileSystem;
            _workorderService = workorderService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // The enum is cast to int because the config stores its resource type as a number.
            return (int)ExternalSyncType.ExportWorkorder == externalSyncConfig.ResourceType;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            return new ExportWorkorder(new ExportWorkorderConfig(syncConfig), _fileSystem, _workorderService);
        }
    }
}

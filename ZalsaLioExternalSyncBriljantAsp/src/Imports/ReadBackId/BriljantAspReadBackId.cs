/*
 * Processes the pending read-backs for a company. Each read-back is routed by its object type to a
 * provider, and only those whose provider runs and returns true are reported as completed to the
 * external sync service. The configuration is built once in the constructor by handing a fresh
 * builder to the caller's delegate.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId
{
    public class BriljantAspReadBackId : BaseExternalSync
    {
        private readonly IExternalSyncService _externalSyncService;
        private readonly IBriljantAspReadbackStrategy _briljantAspReadbackStrategy;
        private readonly BriljantAspReadBackIdConfig _config;

        public BriljantAspReadBackId(IExternalSyncService externalSyncService, IBriljantAspReadbackStrategy briljantAspReadbackStrategy, Action<BriljantAspReadBackIdConfigBuilder> config)
        {
            var builder = new BriljantAspReadBackIdConfigBuilder();
            config(builder);

            _config = builder.Build();
            _externalSyncService = externalSyncService;
            _briljantAspReadbackStrategy = briljantAspReadbackStrategy;
        }

        public override IExternalSyncResult Run()
        {
            // A null CompanyId requests the read-backs for company 0.
            var readBacks = _externalSyncService.GetReadBacks(_config.CompanyId ?? 0);

            var changes = false;

            foreach (var readBack in readBacks)
            {
                var readBackProvider = _briljantAspReadbackStrategy.Create(readBack.ObjectType);

                // A read-back with no provider or a false result stays pending and does not count
                // as a change.
                if (readBackProvider == null || !readBackProvider.Run(readBack, _config))
                {
                    continue;
                }

                _externalSyncService.ReadBackCompleted(readBack.ExternalSyncId);

                changes = true;
            }

            // changes is true when at least one read-back was completed.
            return Completed(changes);
        }
    }
}

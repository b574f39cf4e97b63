/*
 * Runs the portal-admin export every minute, blocking the synchronous Execute on the async Start
 * so that its exceptions surface from Execute.
 */
using System;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.Service
{
    /// <summary>
    /// Runs the export of this environment to the portal admin every minute.
    /// </summary>
    public class ExportEnvironmentWorker : BaseBackgroundWorker<ExportEnvironmentWorker>
    {
        private readonly IExportEnvironment _exportEnvironment;

        public override TimeSpan Interval => TimeSpan.FromMinutes(1);

        public ExportEnvironmentWorker(ILogger<ExportEnvironmentWorker> logger, IExportEnvironment exportEnvironment) : base(logger)
        {
            _exportEnvironment = exportEnvironment;
        }

        protected override void Execute()
        {
            // GetAwaiter().GetResult() rethrows the original exception instead of wrapping it in
            // an AggregateException.
            _exportEnvironment.Start().GetAwaiter().GetResult();
        }
    }
}

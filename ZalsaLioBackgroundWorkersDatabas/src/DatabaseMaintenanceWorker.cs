using System;

using Microsoft.Extensions.Logging;

using ZalsaLio.Core.SharedKernel.BackgroundWorker;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance
{
    /// <summary>
    /// Checks every 10 minutes whether the clock is inside the nightly window and whether
    /// the run has not already been performed today. Two instances may run this worker:
    /// each one reads the last run from the database and only the first stores it.
    /// </summary>
    public class DatabaseMaintenanceWorker(ILogger<DatabaseMaintenanceWorker> logger, IDatabaseMaintenanceService service)
        : BaseBackgroundWorker<DatabaseMaintenanceWorker>(logger)
    {
        public override TimeSpan Interval => TimeSpan.FromMinutes(10);

        /// <summary>
        /// Blocks until RunIfDue completes. The returned result is not used here because the
        /// service logs the report itself.
        /// </summary>
        protected override void Execute() => service.RunIfDue().GetAwaiter().GetResult();
    }
}

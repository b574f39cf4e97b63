using System;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.McpExternalCallCleanup
{
    public class McpExternalCallCleanupStep(IMcpExternalCallRepository repository, IMaintenanceClock clock) : IMcpExternalCallCleanupStep
    {
        public string Name => "McpExternalCallCleanup";

        /// <summary>
        /// Retention when meta_setting 'chatbot_retention_days' has no valid value.
        /// </summary>
        public const int DefaultRetentionDays = 90;

        /// <summary>
        /// Rows deleted per statement. The table may hold a lot of rows, so one large
        /// DELETE could block the other steps.
        /// </summary>
        public const int BatchSize = 1000;

        /// <inheritdoc />
        public async Task Run(MaintenanceLog log)
        {
            var retentionValue = await repository.GetRetentionValue().ConfigureAwait(false);
            var days = RetentionDays(retentionValue, log);
            // CutOff applies Effective again, so the cutoff is always 1..365 days back. Example:
            // 90 days gives now minus 90 days.
            var before = CutOff(clock.Now, days);

            var total = 0;
            var statements = 0;
            int deleted;

            // do/while means at least one statement runs even when nothing is old. A batch smaller
            // than BatchSize means no match is left. Example: 2500 rows take 1000, 1000, 500,
            // which is 3 statements. 2000 rows take 1000, 1000, 0, which is also 3.
            do
            {
                deleted = await repository.DeleteOlderThan(before, BatchSize).ConfigureAwait(false);

                total += deleted;
                statements += 1;
            }
            while (deleted >= BatchSize);

            log.Line($"Deleted {total} rows older than {before:yyyy-MM-dd HH:mm} (chatbot_retention_days = {days}) with {statements} {(statements == 1 ? "statement" : "statements")}.");
        }

        /// <summary>
        /// Reads meta_setting 'chatbot_retention_days', see <see cref="ChatbotRetention.Days"/>.
        /// </summary>
        public static int RetentionDays(string value, MaintenanceLog log) => ChatbotRetention.Days(value, log);

        /// <summary>
        /// The oldest date that is still kept.
        /// </summary>
        public static DateTime CutOff(DateTime now, int days) => now.AddDays(-ChatbotRetention.Effective(days));
    }
}

/*
 * Works out whether the purge API's scheduled run has any work, and calls it only when it does.
 * Run first reads two things over one connection: the number of active purge rules that have an
 * interval, and the two report settings from meta_setting. It closes the connection before making
 * any HTTP call. ShouldCallApi then makes the decision. If it says yes, Run posts to Endpoint with
 * a 10-minute client timeout. A 404 ends the step with a warning, while any other failing status
 * throws through ThrowIfFailed.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GdprPurgeSchedule
{
    public class GdprPurgeScheduleStep : IGdprPurgeScheduleStep
    {
        public const string Endpoint = "/v1/ui/purge/rules/scheduled-run";

        /// <summary>
        /// col_length returns null when the column is absent, so the batch yields 0 instead of an
        /// error. The inner select is wrapped in exec so it is compiled only when it runs; a direct
        /// reference to a missing column would fail when the batch is compiled.
        /// </summary>
        const string SCHEDULED_RULES_SQL = @"
if col_length('purge_rule', 'int_intervalmonths') is null
	select 0
else
	exec('select count(*) from purge_rule where bit_active = 1 and int_intervalmonths is not null')";

        const string SETTINGS_SQL = @"
select  str_property, str_value
from    meta_setting
where   str_property in ('purge_report_email', 'purge_report_summary_months')";

        /// <summary>
        /// A value counts as a summary period only if, after trimming, it is exactly one of these
        /// strings. " 6" passes, but "06" and "2" do not.
        /// </summary>
        static readonly string[] SummaryPeriods = { "1", "3", "6", "12" };
        static readonly TimeSpan ApiTimeout = TimeSpan.FromMinutes(10);

        readonly ISystemOptions _systemOptions;
        readonly IHttpClientFactory _httpClientFactory;
        readonly ILogger<GdprPurgeScheduleStep> _logger;

        public GdprPurgeScheduleStep(ISystemOptions systemOptions, IHttpClientFactory httpClientFactory, ILogger<GdprPurgeScheduleStep> logger)
        {
            _systemOptions = systemOptions;
            _httpClientFactory = httpClientFactory;
            _logger = logger;
        }

        public string Name => "GdprPurgeSchedule";

        public async Task Run(MaintenanceLog log)
        {
            string summaryMonths = null;
            string recipient = null;
            int scheduledRules;

            using (var connection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                await connection.OpenAsync().ConfigureAwait(false);

                using (var command = new SqlCommand(SCHEDULED_RULES_SQL, connection))
                    scheduledRules = Convert.ToInt32(await command.ExecuteScalarAsync().ConfigureAwait(false));

                using (var command = new SqlCommand(SETTINGS_SQL, connection))
                using (var reader = await command.ExecuteReaderAsync().ConfigureAwait(false))
                {
                    while (await reader.ReadAsync().ConfigureAwait(false))
                    {
                        // The query returns only the two properties, so any row that is not the
                        // summary period is taken as the recipient. If a property appears twice,
                        // the last row read wins.
                        if (reader.GetString(0) == "purge_report_summary_months")
                            summaryMonths = reader.IsDBNull(1) ? null : reader.GetString(1);
                        else
                            recipient = reader.IsDBNull(1) ? null : reader.GetString(1);
                    }
                }
            }

            log.Line($"Active rules with an interval: {scheduledRules}");
            log.Line($"Summary period: '{summaryMonths}', recipient set: {!string.IsNullOrWhiteSpace(recipient)}");

            if (!ShouldCallApi(scheduledRules, summaryMonths, recipient))
            {
                log.Line("The API has no work. The API was not called.");
                return;
            }

            var apiClient = await ValbeTraClient.Create(
                _httpClientFactory, _systemOptions, _logger,
                client => { client.Timeout = ApiTimeout; }).ConfigureAwait(false);

            var response = await apiClient.Post(Endpoint).ConfigureAwait(false);

            // A 404 is logged and the step returns normally, so a missing route does not fail the
            // maintenance run.
            if (response.StatusCode == System.Net.HttpStatusCode.NotFound)
            {
                log.Warning("The API has no /v1/ui/purge/rules/scheduled-run. Update the API.");
                return;
            }

            response.ThrowIfFailed();
            log.Line("API response: " + response.Response);
        }

        /// <summary>
        /// Any active interval rule is enough on its own. Without one, a valid period and a
        /// non-blank recipient are both needed. For example, (0, " 6", "x") gives true and (0, "6",
        /// " ") gives false.
        /// </summary>
        public static bool ShouldCallApi(int scheduledRules, string summaryMonths, string recipient)
        {
            if (scheduledRules > 0)
                return true;

            var hasSummaryPeriod = SummaryPeriods.Contains((summaryMonths ?? string.Empty).Trim());
            return hasSummaryPeriod && !string.IsNullOrWhiteSpace(recipient);
        }
    }
}

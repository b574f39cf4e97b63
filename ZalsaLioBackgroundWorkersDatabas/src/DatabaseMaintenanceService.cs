/*
 * Runs the nightly database maintenance. RunIfDue checks the clock window and a once-per-day
 * claim, then Run executes the eight steps one after another in a fixed order. Each step goes
 * through RunStep, which gives it its own MaintenanceLog and turns any exception into an Error
 * result, so the remaining steps still run. FormatReport renders the collected StepResult list as
 * one text report, which is logged at the level that DatabaseMaintenanceResult.Level derives from
 * the worst step status. _lastRunDay is the only mutable state; it lets later ticks of the same
 * day return before touching the database.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

using Microsoft.Extensions.Logging;

using ZalsaLio.Core.Types;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance
{
    /// <summary>
    /// Immutable outcome of one step as RunStep builds it. Lines holds the step's log lines, plus
    /// the exception type, message and details when the step fails. Exception is null unless Status
    /// is Error.
    /// </summary>
    public sealed class StepResult(string name, StepStatus status, TimeSpan duration, IReadOnlyList<string> lines, Exception exception)
    {
        public string Name       { get; } = name;
        public StepStatus     Status     { get; } = status;
        public TimeSpan      Duration   { get; } = duration;
        public IReadOnlyList<string> Lines      { get; } = lines;
        public Exception     Exception  { get; } = exception;
    }

    /// <summary>
    /// Result of one night's maintenance run.
    /// </summary>
    public sealed class DatabaseMaintenanceResult(DateTime start, TimeSpan duration, IReadOnlyList<StepResult> steps, string report)
    {
        public DateTime       Start    { get; } = start;
        public TimeSpan      Duration { get; } = duration;
        public IReadOnlyList<StepResult> Steps   { get; } = steps;
        public string        Report   { get; } = report;

        /// <summary>
        /// Counts only Error steps; steps with Warning status are not counted as failed.
        /// </summary>
        public int FailedSteps => Steps.Count(x => x.Status == StepStatus.Error);

        /// <summary>
        /// Error if any step failed, Warning if a step reported warnings,
        /// otherwise Information.
        /// </summary>
        public LogLevel Level
        {
            get
            {
                // Error is checked before Warning, so one failed step outranks any number of
                // warnings; an empty step list gives Information.
                if (Steps.Any(x => x.Status == StepStatus.Error)) return LogLevel.Error;

                if (Steps.Any(x => x.Status == StepStatus.Warning)) return LogLevel.Warning;

                return LogLevel.Information;
            }
        }
    }

    /// <summary>
    /// The nightly database maintenance of zalsalio.
    /// </summary>
    /// <remarks>
    /// Every 10 minutes the worker checks whether the clock is inside the window 04:00-07:00 and whether
    /// the run has not already been performed today; the claim of the day is stored in the database.
    /// </remarks>
    public class DatabaseMaintenanceService(
        IMaintenanceClock clock,
        ILastRunRepository lastRunRepository,
        ILogger<DatabaseMaintenanceService> logger,
        GpsUnitDeactivationDate.IGpsUnitDeactivationDateStep gpsUnitDeactivationDate,
        ExternalSyncConfigTerminationDate.IExternalSyncConfigTerminationDateStep externalSyncConfigTerminationDate,
        GdprPurgeSchedule.IGdprPurgeScheduleStep gdprPurgeSchedule,
        GenerateCheckpointLogs.IGenerateCheckpointLogsStep generateCheckpointLogs,
        McpExternalCallCleanup.IMcpExternalCallCleanupStep mcpExternalCallCleanup,
        ChatbotPurge.IChatbotPurgeStep chatbotPurge,
        ChatbotUserPurge.IChatbotUserPurgeStep chatbotUserPurge,
        RebuildIndexes.IRebuildIndexesStep rebuildIndexes)
        : IDatabaseMaintenanceService
    {
        /// <summary>
        /// Custom TimeSpan format: 1 minute 5.25 seconds prints as 00:01:05.250. The day component
        /// is not shown, so hh only covers 0 to 23 hours.
        /// </summary>
        private const string DurationFormat = @"hh\:mm\:ss\.fff";

        /// <summary>
        /// Window in which the run is allowed to start: 04:00 up to 07:00. The middle is at 05:30.
        /// </summary>
        public static readonly TimeSpan WindowStart = new TimeSpan(4, 0, 0);
        /// <summary>
        /// End of the window, exclusive.
        /// </summary>
        public static readonly TimeSpan WindowEnd = new TimeSpan(7, 0, 0);

        // In-memory day of the last start. It only avoids a query on every tick after
        // today's run; the authoritative copy is the value of the
        // 'database_maintenance_last_run' setting in the database.
        private DateTime? _lastRunDay;
        private readonly IMaintenanceClock _clock = clock;
        private readonly ILastRunRepository _lastRunRepository = lastRunRepository;
        private readonly ILogger<DatabaseMaintenanceService> _logger = logger;
        /// <summary>
        /// The order of this array is the execution order in Run, so the index rebuild runs after
        /// all other steps.
        /// </summary>
        private readonly IDatabaseMaintenanceStep[] _steps =
        [
            gpsUnitDeactivationDate,
            externalSyncConfigTerminationDate,
            gdprPurgeSchedule,
            generateCheckpointLogs,
            mcpExternalCallCleanup,
            chatbotPurge,
            chatbotUserPurge,
            rebuildIndexes
        ];

        /// <inheritdoc />
        public IReadOnlyList<IDatabaseMaintenanceStep> Steps => _steps;

        /// <summary>
        /// Whether the given time is inside the run window, from 04:00 inclusive up to 07:00 exclusive.
        /// </summary>
        public static bool IsInWindow(DateTime time) => time.TimeOfDay >= WindowStart && time.TimeOfDay < WindowEnd;

        /// <inheritdoc />
        public async Task<DatabaseMaintenanceResult> RunIfDue()
        {
            var now = _clock.Now;
            // Cheap checks come first. Once _lastRunDay holds today's date, every later tick that
            // day returns null without a query, and outside 04:00-07:00 nothing happens either.
            // Example: a tick at 06:50 after a run started at 04:10 returns here.
            if (_lastRunDay == now.Date || !IsInWindow(now)) return null;

            bool claimed;

            try
            {
                // TryClaim returns false when another instance already stored today's date, and
                // this instance then returns null below.
                claimed = await _lastRunRepository.TryClaim(now).ConfigureAwait(false);
            }
            catch (Exception exception)
            {
                _logger.LogError(exception, "DatabaseMaintenance: the last run could not be stored in meta_setting '{Property}'. The run starts anyway.\n{Details}", LastRunRepository.Property, exception.ToMelroroJsonSafe(true));
                // A failed claim is treated as won, so a database error on meta_setting does not
                // skip the night's run; in that case two instances can both run.
                claimed = true;
            }

            // Set whether or not the claim was won, so a lost claim is not tried again on the
            // later ticks of the same day.
            _lastRunDay = now.Date;

            return claimed ? await Run().ConfigureAwait(false) : null;
        }

        /// <inheritdoc />
        public async Task<DatabaseMaintenanceResult> Run()
        {
            var start = _clock.Now;
            // start is wall-clock time for the report, while the stopwatch measures the duration
            // independently of clock changes.
            var stopwatch = Stopwatch.StartNew();
            var results = new List<StepResult>();

            // Steps run one after another, never in parallel. RunStep catches every step
            // exception, so a failing step does not stop the later ones.
            foreach (var step in _steps)
            {
                results.Add(await RunStep(step).ConfigureAwait(false));
            }

            var report = FormatReport(start, stopwatch.Elapsed, results);
            var @return = new DatabaseMaintenanceResult(start, stopwatch.Elapsed, results, report);

            // The whole report is written as a single log entry at the level given by Level.
            _logger.Log(@return.Level, "{Report}", report);

            return @return;
        }

        private async Task<StepResult> RunStep(IDatabaseMaintenanceStep step)
        {
            // Each step gets a fresh log, so the lines and HasWarnings of one step never carry
            // over into another.
            var log = new MaintenanceLog();
            var stopwatch = Stopwatch.StartNew();

            try
            {
                await step.Run(log).ConfigureAwait(false);

                // Warning status comes only from calls to log.Warning during the step; exceptions
                // lead to the Error branch below.
                return new StepResult(step.Name, log.HasWarnings ? StepStatus.Warning : StepStatus.Ok, stopwatch.Elapsed, log.Lines, null);
            }
            catch (Exception exception)
            {
                // Elapsed is read once, so the logged duration and the result's duration agree.
                var failedAt = stopwatch.Elapsed;
                var details = exception.ToMelroroJsonSafe(true);

                _logger.LogError(exception, "DatabaseMaintenance: the step {Step} failed after {Duration}.\n{Details}", step.Name, failedAt.ToString(DurationFormat), details);

                // The exception is appended after whatever the step logged before it failed, so
                // the report shows it under that step.
                log.Line(exception.GetType().FullName + ": " + exception.Message);
                log.Line(details);

                return new StepResult(step.Name, StepStatus.Error, failedAt, log.Lines, exception);
            }
        }

        /// <summary>
        /// Human-readable report of one run.
        /// </summary>
        public static string FormatReport(DateTime start, TimeSpan duration, IReadOnlyList<StepResult> results)
        {
            var failed = results.Count(x => x.Status == StepStatus.Error);
            // width is the longest step name and pads the names so that durations line up. An
            // empty list gives 0 without calling Max, which throws on an empty sequence.
            var width = results.Count == 0 ? 0 : results.Max(x => x.Name.Length);

            var builder = new StringBuilder();

            builder.Append("DatabaseMaintenance: ");
            // Example: 8 steps with 1 error give "DatabaseMaintenance: 1 of 8 steps failed. Start
            // ..., duration ...".
            builder.Append(failed == 0 ? $"{results.Count} steps done" : $"{failed} of {results.Count} steps failed");
            builder.AppendLine($". Start {start:yyyy-MM-dd HH:mm:ss}, duration {duration.ToString(DurationFormat)}.");

            foreach (var result in results)
            {
                // The status is padded to 9 characters, the length of "[WARNING]", and the name to
                // width, so every duration starts in the same column.
                builder.AppendLine($"  {StatusText(result.Status),-9} {result.Name.PadRight(width)}  {result.Duration.ToString(DurationFormat)}");

                foreach (var line in result.Lines)
                {
                    // A step's own lines are indented by 14 spaces beneath its status line.
                    builder.AppendLine("              " + line);
                }
            }

            return builder.ToString();
        }

        /// <summary>
        /// Every status other than Ok and Warning is shown as [ERROR].
        /// </summary>
        private static string StatusText(StepStatus status) => status switch
        {
            StepStatus.Ok      => "[OK]",
            StepStatus.Warning => "[WARNING]",
            _                  => "[ERROR]",
        };
    }
}

/*
 * Runs the user purge. It reads the grace period, derives both cut-offs from one clock reading,
 * and counts affected users, returning early when there are none. It then deletes discussions in
 * batches until a batch comes back short or the timer passes MaxDuration. Only when the
 * discussions finish does it delete MCP calls in larger batches under the same timer. Work cut
 * short by the timer is left to the next run.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Threading.Tasks;
using ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotUserPurge;

public class ChatbotUserPurgeStep : IChatbotUserPurgeStep, IDatabaseMaintenanceStep
{
    /// <summary>The "chatbot_inactive_user_days" default: 30 days.</summary>
    public const int DefaultGracePeriodDays = 30;

    /// <summary>
    /// Same small batch as ChatbotPurgeStep, 20, because each discussion fans out into actions,
    /// messages and feedback.
    /// </summary>
    public const int BatchSize = ChatbotPurgeStep.BatchSize;
    public const int McpCallBatchSize = 1000;

    public static readonly TimeSpan MaxDuration = TimeSpan.FromMinutes(30);

    private readonly IChatbotUserPurgeRepository _repository;
    private readonly IMaintenanceClock _clock;

    public ChatbotUserPurgeStep(
        IChatbotUserPurgeRepository repository,
        IMaintenanceClock clock)
    {
        _repository = repository;
        _clock = clock;
    }

    public string Name => "ChatbotUserPurge";

    /// <see cref="ChatbotPurgeStep.StartTimer"/>.
    protected virtual Func<TimeSpan> StartTimer()
    {
        var stopwatch = Stopwatch.StartNew();
        return () => stopwatch.Elapsed;
    }

    public async Task Run(MaintenanceLog log)
    {
        var now = _clock.Now;
        var gracePeriodDays = GracePeriodDays(
            await _repository.GetGracePeriodValue().ConfigureAwait(false), log);
        var cutOffs = CutOffs(now, gracePeriodDays);

        log.Line(cutOffs.InactiveBefore == null
            ? $"Inactive users: none can be inactive for {gracePeriodDays} days " +
              $"({ChatbotUserPurgeRepository.Property})."
            : $"Inactive users: Slutat or a login end date, before {cutOffs.InactiveBefore.Value:yyyy-MM-dd HH:mm} " +
              $"({ChatbotUserPurgeRepository.Property} = {gracePeriodDays}).");

        // Counting comes before the timer starts, so a run with no matching users makes no delete
        // calls.
        var counts = await _repository.CountUsers(cutOffs).ConfigureAwait(false);
        if (counts.Removed == 0 && counts.Inactive == 0)
        {
            log.Line("No removed or inactive user has chat data or MCP calls.");
            return;
        }

        log.Line($"Users with data: {counts.Removed} removed, {counts.Inactive} inactive.");

        var elapsed = StartTimer();
        var total = new ChatbotPurgeCounts();
        var batches = 0;
        ChatbotPurgeCounts batch;

        // Runs at least once. A full batch of 20 means more may remain, and a short one ends the
        // loop. For example, 45 qualifying discussions give 20, 20 and 5 in three batches. The
        // timer is read only between batches, so the last batch can run past MaxDuration.
        do
        {
            batch = await _repository.DeleteDiscussionBatch(cutOffs, BatchSize).ConfigureAwait(false);
            total.Add(batch);
            batches++;
        } while (batch.Discussions >= BatchSize && elapsed() < MaxDuration);

        log.Line($"Deleted {total.Discussions} discussions, {total.Messages} messages, {total.Feedback} feedback rows, {total.Actions} actions " +
                 $"and {total.ActionRows} action rows with {batches} {(batches == 1 ? "batch" : "batches")}.");

        // A full last batch here means the timer ended the loop, so the MCP calls wait for the
        // next run.
        if (batch.Discussions >= BatchSize)
        {
            log.Line($"Stopped after {MaxDuration.TotalMinutes} minutes, before the MCP calls. The next run continues.");
            return;
        }

        var calls = 0;
        var statements = 0;
        int rows;

        // Shares the timer started before the discussions, so MCP deletes get only what is left of
        // the 30 minutes. Even so, one statement runs even if that time is already gone.
        do
        {
            rows = await _repository.DeleteMcpCallBatch(cutOffs, McpCallBatchSize).ConfigureAwait(false);
            calls += rows;
            statements++;
        } while (rows >= McpCallBatchSize && elapsed() < MaxDuration);

        log.Line($"Deleted {calls} MCP calls with {statements} {(statements == 1 ? "statement" : "statements")}.");

        if (rows >= McpCallBatchSize)
        {
            log.Line($"Stopped after {MaxDuration.TotalMinutes} minutes. The next run continues.");
        }
    }

    /// <summary>
    /// Accepts an integer of 0 or more with leading zeros, like "0033", and surrounding
    /// whitespace. A negative number, a decimal, text and an empty value keep 30.
    /// </summary>
    public static int GracePeriodDays(string value, MaintenanceLog log)
    {
        // Examples: " 0033 " gives 33, "0" gives 0, while "-5" and "7.5" fail the test and give 30
        // with a warning.
        if (string.IsNullOrWhiteSpace(value))
        {
            log.Warning(
                $"meta_setting '{ChatbotUserPurgeRepository.Property}' has no value. The step uses " +
                $"{DefaultGracePeriodDays} days.");
            return DefaultGracePeriodDays;
        }

        if (int.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var days) && days >= 0)
        {
            return days;
        }

        log.Warning(
            $"meta_setting '{ChatbotUserPurgeRepository.Property}' is not a whole number of 0 or more: '{value}'. The step " +
            $"uses {DefaultGracePeriodDays} days.");
        return DefaultGracePeriodDays;
    }

    /// <summary>
    /// ProgressSince is 24 hours before now, so at 12:00 an executing action that progressed after
    /// 12:00 the day before still keeps its discussion.
    /// </summary>
    public static ChatbotUserPurgeCutOffs CutOffs(DateTime now, int gracePeriodDays) =>
        new(
            ChatbotRetention.CutOff(now, gracePeriodDays),
            now - ChatbotPurgeStep.ActionProgressWindow);
}

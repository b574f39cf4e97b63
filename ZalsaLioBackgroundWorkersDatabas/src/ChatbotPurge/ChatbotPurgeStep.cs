using System;
using System.Diagnostics;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

public class ChatbotPurgeStep : IChatbotPurgeStep, IDatabaseMaintenanceStep
{
    /// <summary>
    /// A deleted discussion is kept 7 days after time_deleted.
    /// </summary>
    public static readonly TimeSpan DeletedGracePeriod = TimeSpan.FromDays(7);

    /// <summary>
    /// An executing action that progressed within the window keeps its discussion.
    /// </summary>
    public static readonly TimeSpan ActionProgressWindow = TimeSpan.FromHours(24);

    /// <summary>Small, each discussion fans into its actions, its messages and their feedback.</summary>
    public const int BatchSize = 20;

    /// <summary>
    /// The fence for one run, the remaining batches wait for the next run.
    /// </summary>
    public static readonly TimeSpan MaxDuration = TimeSpan.FromMinutes(30);

    private readonly IChatbotPurgeRepository _repository;
    private readonly IMaintenanceClock _clock;

    public ChatbotPurgeStep(IChatbotPurgeRepository repository, IMaintenanceClock clock)
    {
        _repository = repository;
        _clock = clock;
    }

    public string Name => "ChatbotPurge";

    /// <summary>
    /// Seam, a test measures a day of elapsed time instead of sleeping one.
    /// </summary>
    protected virtual Func<TimeSpan> StartTimer()
    {
        var stopwatch = Stopwatch.StartNew();
        return () => stopwatch.Elapsed;
    }

    public async Task Run(MaintenanceLog log)
    {
        var now = _clock.Now;
        var retention = ChatbotRetention.Days(await _repository.GetRetentionValue().ConfigureAwait(false), log);
        var cutOffs = CutOffs(now, retention);

        // CutOffs always sets UnusedBefore here, so the date is never empty.
        log.Line($"Discussions not used since {cutOffs.UnusedBefore:yyyy-MM-dd HH:mm} (chatbot_retention_days = {retention}).");
        log.Line($"Deleted discussions with time_deleted before {cutOffs.DeletedBefore:yyyy-MM-dd HH:mm} ({DeletedGracePeriod.TotalDays} days).");

        var elapsed = StartTimer();
        var total = new ChatbotPurgeCounts();
        var batches = 0;
        ChatbotPurgeCounts batch;

        // At least one batch runs.
        do
        {
            batch = await _repository.DeleteBatch(cutOffs, BatchSize).ConfigureAwait(false);
            total.Add(batch);
            batches++;
        } while (batch.Discussions >= BatchSize && elapsed() < MaxDuration);

        log.Line($"Deleted {total.Discussions} discussions, {total.Messages} messages, {total.Feedback} feedback rows, {total.Actions} actions " +
                 $"and {total.ActionRows} action rows with {batches} {(batches == 1 ? "batch" : "batches")}.");

        if (batch.Discussions >= BatchSize)
        {
            log.Line($"Stopped after {MaxDuration.TotalMinutes} minutes. The next run continues.");
        }
    }

    /// <summary>
    /// Now 14:30 gives Today at midnight, DeletedBefore 14:30 seven days back and ProgressSince
    /// 14:30 the day before.
    /// </summary>
    public static ChatbotPurgeCutOffs CutOffs(DateTime now, int retentionDays) =>
        new(
            now.AddDays(-ChatbotRetention.Effective(retentionDays)),
            now - DeletedGracePeriod,
            now.Date,
            now - ActionProgressWindow);
}

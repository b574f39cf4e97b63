using System;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

/// <summary>Datetime cut offs of one purge run.</summary>
public sealed class ChatbotPurgeCutOffs
{
    /// <summary>
    /// ChatbotPurgeStep.CutOffs fills all four from one now.
    /// </summary>
    public ChatbotPurgeCutOffs(
        DateTime? unusedBefore,
        DateTime deletedBefore,
        DateTime today,
        DateTime progressSince)
    {
        UnusedBefore = unusedBefore;
        DeletedBefore = deletedBefore;
        Today = today;
        ProgressSince = progressSince;
    }

    /// <summary>Null purges only the discussions the user deleted.</summary>
    public DateTime? UnusedBefore { get; }
    public DateTime DeletedBefore { get; }
    /// <summary>
    /// Midnight of the run's day; a discussion modified on that day is never taken.
    /// </summary>
    public DateTime Today { get; }
    public DateTime ProgressSince { get; }
}

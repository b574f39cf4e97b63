/*
 * Two plain data carriers: a pair of cut-off times, where only the inactivity cut-off may be null,
 * and a mutable pair of counters that callers set and read.
 */
namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotUserPurge
{
    public sealed class ChatbotUserPurgeCutOffs
    {
        public ChatbotUserPurgeCutOffs(System.DateTime? inactiveBefore, System.DateTime progressSince)
        {
            InactiveBefore = inactiveBefore;
            ProgressSince = progressSince;
        }

        public System.DateTime? InactiveBefore { get; }

        public System.DateTime ProgressSince { get; }
    }

    public sealed class ChatbotUserCounts
    {
        public int Removed { get; set; }
        public int Inactive { get; set; }
    }
}

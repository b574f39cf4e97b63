/*
 * Row counts of one delete batch, or a running total of a run. Both steps keep one total and sum
 * each batch into it with Add.
 */
namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

/// <summary>The deleted rows of one batch, read from the delete's SELECT.</summary>
public sealed class ChatbotPurgeCounts
{
    public int Discussions { get; set; }
    public int Messages { get; set; }
    public int Feedback { get; set; }
    public int Actions { get; set; }
    public int ActionRows { get; set; }

    /// <summary>
    /// Adds each of the five counts field by field; other is left unchanged.
    /// </summary>
    public void Add(ChatbotPurgeCounts other)
    {
        Discussions += other.Discussions;
        Messages += other.Messages;
        Feedback += other.Feedback;
        Actions += other.Actions;
        ActionRows += other.ActionRows;
    }
}

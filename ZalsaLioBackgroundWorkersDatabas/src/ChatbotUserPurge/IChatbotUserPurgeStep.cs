/*
 * Declares the chatbot user purge step and its repository, which reads a grace period as text,
 * counts users past the cut-offs, and deletes discussions and Mcp call records in batches.
 */
using System.Threading.Tasks;
using ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotUserPurge;

public interface IChatbotUserPurgeStep : IDatabaseMaintenanceStep
{
}

public interface IChatbotUserPurgeRepository
{
    Task<string> GetGracePeriodValue();
    Task<ChatbotUserCounts> CountUsers(ChatbotUserPurgeCutOffs cutOffs);
    Task<ChatbotPurgeCounts> DeleteDiscussionBatch(ChatbotUserPurgeCutOffs cutOffs, int batchSize);
    Task<int> DeleteMcpCallBatch(ChatbotUserPurgeCutOffs cutOffs, int batchSize);
}

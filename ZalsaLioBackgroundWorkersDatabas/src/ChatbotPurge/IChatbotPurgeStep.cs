/*
 * Declares the chatbot purge step and its repository: a text retention setting and batched deletes
 * that return counts.
 */
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

public interface IChatbotPurgeStep : IDatabaseMaintenanceStep
{
}

public interface IChatbotPurgeRepository
{
    Task<string> GetRetentionValue();
    Task<ChatbotPurgeCounts> DeleteBatch(ChatbotPurgeCutOffs cutOffs, int batchSize);
}

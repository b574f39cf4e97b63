/*
 * Declares a member-less step type, plus a store that reads a retention value and deletes rows
 * before a date in batches, returning a count.
 */
using System;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.McpExternalCallCleanup
{
    public interface IMcpExternalCallCleanupStep : IDatabaseMaintenanceStep
    {
    }

    public interface IMcpExternalCallRepository
    {
        Task<string> GetRetentionValue();
        Task<int> DeleteOlderThan(DateTime before, int batchSize);
    }
}

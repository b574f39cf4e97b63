/*
 * Declares the external sync queue: read-backs per company, rows to execute filtered by company
 * and object types, status updates through small id-bearing inputs, payload lookup by id, a check
 * for a newer row, and deletion in chunks.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.Infrastructure.ExternalSync
{
    public interface IExternalSyncRepository
    {
        IEnumerable<ExternalSyncReadBack> GetReadBacks(int companyId);
        void ReadBackCompleted(int readbackId);
        IEnumerable<IExternalSyncDtoResult> GetExternalSyncsToExecute(IExternalSyncToExecuteDto dto);
        void UpdateExecuted(IExternalSyncExecutedDto model);
        void UpdateCompleted(IExternalSyncCompletedDto model);
        void Error(IExternalSyncErrorDto model);
        string GetExternalSyncData(int id);
        int? GetNewerExternalSyncId(int id, int? companyId, int objectType, string writeBackId);
        void DeleteExternalSyncs(int chunkSize);
    }
}

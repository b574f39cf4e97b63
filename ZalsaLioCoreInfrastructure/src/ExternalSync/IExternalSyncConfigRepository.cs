/*
 * Declares state changes for external sync configurations selected by group number. Most calls
 * take the whole ExternalSyncConfig, while SetError and UpdateSyncTime also accept a nullable
 * config id. SetStatus returns an ExternalSyncConfig. GetSyncStatus returns the status as a
 * nullable int rather than an ExternalSyncStatus.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.ExternalSync
{
    public interface IExternalSyncConfigRepository
    {
        IEnumerable<ExternalSyncConfig> GetSyncsToExecute(int group);
        void SetError(ExternalSyncConfig externalSyncConfig, string error);
        void SetError(int? externalSyncConfigId, string error);
        void UpdateSyncTime(ExternalSyncConfig externalSyncConfig);
        void UpdateSyncTime(int? externalSyncConfigId);
        void UpdateSyncTimeToRunStart(ExternalSyncConfig externalSyncConfig);
        ExternalSyncConfig SetStatus(ExternalSyncConfig externalSyncConfig, ExternalSyncStatus status);
        void SyncStarted(ExternalSyncConfig externalSyncConfig);
        void SyncCompleted(ExternalSyncConfig externalSyncConfig);
        void InvokeFailed(ExternalSyncConfig externalSyncConfig, string error);
        void ResyncCompleted(ExternalSyncConfig externalSyncConfig);
        /// <summary>
        /// Records progress for the config as a total unit count and a processed unit count.
        /// </summary>
        void UpdateSyncStatistics(ExternalSyncConfig externalSyncConfig, int totalUnits, int processedUnits);
        int? GetSyncStatus(ExternalSyncConfig externalSyncConfig);
        void UpdateSyncKey(ExternalSyncConfig externalSyncConfig, string syncKey);
    }
}

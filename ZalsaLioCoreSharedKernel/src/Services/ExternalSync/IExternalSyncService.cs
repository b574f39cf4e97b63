/*
 * Data access for external_sync: pending rows and read-backs per company, plus the executed,
 * completed and error updates that ExportHandler.Export calls in that order. The tests show that
 * GetExternalSyncsToExecute applies retry waits.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.Services.ExternalSync
{
    public interface IExternalSyncService
    {
        IEnumerable<ExternalSyncReadBack> GetReadBacks(int companyId);
        /// <summary>
        /// BaseReadbackIdHandler passes the row's ExternalSyncId here.
        /// </summary>
        void ReadBackCompleted(int readbackId);
        IEnumerable<IExternalSyncModelResult> GetExternalSyncsToExecute(IExternalSyncModel model);
        XElement GetData(int externalSyncId);
        IEnumerable<int> GetAttachments(int externalSyncId);
        int? GetNewerExternalSyncId(IExternalSyncModelResult model);
        void UpdateExecuted(IExternalSyncExecutedModel model);
        void UpdateCompleted(IExternalSyncCompletedModel model);
        void Error(IExternalSyncErrorModel model);
    }
}

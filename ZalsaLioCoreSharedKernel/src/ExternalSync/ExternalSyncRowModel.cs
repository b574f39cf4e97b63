/*
 * Argument objects for IExternalSyncService. ExternalSyncModel is the query filter for pending
 * rows: one company plus the object types to take. ExternalSyncRowModel implements all three
 * row-update interfaces, so ExportHandler.Export uses one type for every update: id only for
 * executed, id and result for completed, id and error text for error.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    internal class ExternalSyncModel : IExternalSyncModel
    {
        public ExternalSyncModel(int companyId, IEnumerable<ExternalSyncObjectType> externalSyncObjectTypes)
        {
            CompanyId = companyId;
            // The sequence is stored as given and is not copied or enumerated here.
            ExternalSyncObjectTypes = externalSyncObjectTypes;
        }

        public int CompanyId { get; }
        public IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes { get; }
    }

    /// <summary>
    /// The executed, completed or error update of one external_sync row.
    /// </summary>
    internal class ExternalSyncRowModel : IExternalSyncExecutedModel, IExternalSyncCompletedModel, IExternalSyncErrorModel
    {
        private readonly IExternalSyncExportResult _result;

        /// <summary>
        /// Every result-derived property is null without a result. For example, new
        /// ExternalSyncRowModel(7) gives Id 7, and DebugData, ReadBackId, GuidId and UpdateId are
        /// null.
        /// </summary>
        public ExternalSyncRowModel(int id, IExternalSyncExportResult result = null, string error = null)
        {
            Id = id;
            _result = result;
            Error = error;
        }

        public int Id { get; }
        public string Error { get; }
        public string DebugData => _result?.DebugData;
        public int? ReadBackId => _result?.ReadBackId;
        public Guid? GuidId => _result?.GuidId;
        public string UpdateId => _result?.UpdateId;
    }
}

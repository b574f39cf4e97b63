using System;

namespace ZalsaLio.Core.Services.ExternalSync
{
    /// <summary>
    /// What one export reports back; it is stored on the completed external_sync row.
    /// </summary>
    public interface IExternalSyncExportResult
    {
        string DebugData { get; }
        int? ReadBackId { get; }
        Guid? GuidId { get; }
        string UpdateId { get; }
    }
}

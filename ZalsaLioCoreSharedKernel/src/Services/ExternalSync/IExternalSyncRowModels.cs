/*
 * The three updates to one external_sync row, each keyed by Id: executed carries the id alone,
 * completed carries the export's result fields, and error carries the text.
 */
using System;

namespace ZalsaLio.Core.Services.ExternalSync
{
    public interface IExternalSyncExecutedModel
    {
        int Id { get; }
    }

    public interface IExternalSyncCompletedModel
    {
        int Id { get; }
        string DebugData { get; }
        int? ReadBackId { get; }
        Guid? GuidId { get; }
        string UpdateId { get; }
    }

    public interface IExternalSyncErrorModel
    {
        int Id { get; }
        string Error { get; }
    }
}

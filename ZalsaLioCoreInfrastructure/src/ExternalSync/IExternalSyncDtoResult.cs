/*
 * Describes one queued external sync row as read back, with its payload, object type, retry and
 * attempt counts, error, and timestamps.
 */
using System;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.ExternalSync
{
    public interface IExternalSyncDtoResult
    {
        int Id { get; }
        int? CompanyId { get; }
        /// <summary>
        /// Data and GuidId alone have setters, so a consumer can replace them on a fetched row.
        /// </summary>
        string Data { get; set; }
        ExternalSyncObjectType ObjectType { get; }
        int? Task { get; }
        DateTime? Created { get; }
        string Updateid { get; }
        int? Salesman { get; }
        string WritebackId { get; }
        int? NoRetry { get; }
        int? ExternalSyncConfig { get; }
        int? Attempts { get; }
        string Error { get; }
        DateTime? Executed { get; }
        DateTime? Completed { get; }
        string DebugData { get; }
        int? Readback { get; }
        Guid? GuidId { get; set; }
    }
}

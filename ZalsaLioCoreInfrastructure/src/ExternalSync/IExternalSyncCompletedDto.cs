/*
 * Input for marking an external sync completed, with an optional read-back id, guid and debug
 * data.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ExternalSync
{
    public interface IExternalSyncCompletedDto
    {
        int Id { get; }

        string DebugData { get; }

        int? ReadBackId { get; }

        Guid? GuidId { get; }

        string UpdateId { get; }
    }
}

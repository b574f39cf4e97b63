/*
 * Read-only sync settings: a company id, a resync flag and a start time.
 */
using System;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncConfig
    {
        int CompanyId { get; }
        bool Resync { get; }
        DateTime FetchFrom { get; }
    }
}

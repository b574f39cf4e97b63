/*
 * Import settings: API endpoint and bearer token, company, default project values, and the
 * FetchFrom date from which actions are fetched.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.IAuditor.Imports
{
    public interface IImportOrderSyncConfig
    {
        string Url { get; }
        string Token { get; }
        string DefaultProject { get; }
        int Company { get; }
        string NoDefaultProjectText { get; }
        DateTime FetchFrom { get; }
    }
}

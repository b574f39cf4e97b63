/*
 * Export settings beyond the generic sync config: endpoint, bearer token, company and external
 * system.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.IAuditor.Exports
{
    public interface IExportOrderConfig : IExternalSyncConfig
    {
        string Url { get; }
        string Token { get; }
        int Company { get; }
        string ExternalSystem { get; }
    }
}

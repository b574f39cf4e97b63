/*
 * Named settings of the time-report export, on top of the shared sync config;
 * ExportMelroroTimeReportsConfig fills them from the generic parameter slots.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Melroro.Exports.Timereports
{
    public interface IExportMelroroTimeReportsConfig : IExternalSyncConfig
    {
        string Api { get; }
        string Username { get; }
        string Password { get; }
        string ExternalMelroroSystemName { get; }
        string ExportAsSystemName { get; }
        int? DefaultTimereportSalesmanId { get; }
    }
}

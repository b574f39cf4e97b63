/*
 * Wraps the sync configuration for invoice payment imports. A missing company becomes
 * int.MinValue, a ManualSync status marks a resync, and the fetch start date comes from
 * GetDate.GetFetchFrom given that flag.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.InvoicePayments
{
    public class ImportInvoicePaymentsConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        public ImportInvoicePaymentsConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        public int CompanyId => _config.Company ?? int.MinValue;

        public bool Resync => _config.Status == (int)ExternalSyncStatus.ManualSync;

        public DateTime? FetchFrom => GetDate.GetFetchFrom(Resync, _config);
    }
}

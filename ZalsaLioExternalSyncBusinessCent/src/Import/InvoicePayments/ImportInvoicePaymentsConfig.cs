using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using System;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.InvoicePayments
{
    public class ImportInvoicePaymentsConfig : AuthenticationConfiguration
    {
        private readonly Core.Types.__ExternalSync.ExternalSyncConfig _config;

        public ImportInvoicePaymentsConfig(
            Core.Types.__ExternalSync.ExternalSyncConfig config
        ) : base(config)
        {
            _config = config;
        }
        /// <summary>
        /// Run reads this before DeleteAll, so a missing Company throws before anything is deleted.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        /// <summary>
        /// If true, remove all data on company and replace with payments from api.
        /// This will clean up deleted payments.
        /// </summary>
        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
        /// <summary>
        /// Converted to UTC in Run before it bounds the modified-since filter.
        /// </summary>
        public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);
        /// <summary>
        /// Base address for the customerPayments endpoint; a null Parameter1 throws.
        /// </summary>
        public string Url =>
            _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
    }
}

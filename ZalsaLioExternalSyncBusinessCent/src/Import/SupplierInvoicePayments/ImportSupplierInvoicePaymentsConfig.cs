/*
 * Wraps the sync config for payment import, reading company, status, fetch start and API base URL
 * from it. It throws NullReferenceException with the field name when Company or Parameter1 is
 * null.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoicePayments
{
    public class ImportSupplierInvoicePaymentsConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        public ImportSupplierInvoicePaymentsConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        /// <summary>
        /// Resync holds only when the stored integer status equals the Resync enum value.
        /// </summary>
        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
        public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);

        public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
    }
}

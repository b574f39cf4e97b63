/*
 * Exposes the settings the customer invoice import reads: company, resync flag, fetch start and
 * project segment id. Each is read through ExternalSyncConfig extension methods.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoices
{
    public class ImportCustomerInvoicesConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        private readonly DateTime _hardCodedStartDateForImport;

        public ImportCustomerInvoicesConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
            // A fixed start date, handed to the FetchFrom extension on every read.
            _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
        }

        public int CompanyId => ExternalSyncConfigExtensions.Company(_config);

        public bool Resync => _config.IsResync();

        public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);
        
        public int ProjectNumberSegmentId => _config.ProjectNumberSegmentId();
    }
}

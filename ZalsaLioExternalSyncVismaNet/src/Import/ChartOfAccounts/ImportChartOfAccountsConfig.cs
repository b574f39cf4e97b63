/*
 * Settings for the account import, built on an ExternalSyncConfig. The base class supplies
 * authentication, and the company, resync flag and fetch start are read from the wrapped config on
 * each access.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ChartOfAccounts
{
    public class ImportChartOfAccountsConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        private readonly DateTime _hardCodedStartDateForImport;

        public ImportChartOfAccountsConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
            // A fixed start date, handed to _config.FetchFrom when FetchFrom is read.
            _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
        }

        public int CompanyId
        {
            get { return _config.Company(); }
        }

        public bool Resync
        {
            get { return _config.IsResync(); }
        }

        public DateTime? FetchFrom
        {
            get
            {
                return _config.FetchFrom(_hardCodedStartDateForImport);
            }
        }
    }
}

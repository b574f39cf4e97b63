/*
 * Currency import settings over an ExternalSyncConfig. Authentication comes from the base class,
 * and the company, resync flag and fetch start are read from the wrapped config whenever asked.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Currencies
{
    public class ImportCurrenciesConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        private readonly DateTime _hardCodedStartDateForImport;

        public ImportCurrenciesConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
            // A fixed start date, used only as the argument to _config.FetchFrom.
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

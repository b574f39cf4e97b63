using System;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Customers
{
    public class ImportCustomersConfig : AuthenticationConfiguration
    {
        private readonly Core.Types.__ExternalSync.ExternalSyncConfig _config;

        public ImportCustomersConfig(Core.Types.__ExternalSync.ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        /// <summary>
        /// Run reads this before DeleteAll, so a missing Company throws before anything is deleted.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        /// <summary>
        /// If true, remove all data on company and replace with customers from api.
        /// This will clean up deleted customers.
        /// </summary>
        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
        /// <summary>
        /// Converted to UTC in Run before it goes into the filter.
        /// </summary>
        public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);
        /// <summary>
        /// Base address handed to Endpoint; a null Parameter1 throws when Run builds the URL.
        /// </summary>
        public string Url =>
            _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
    }
}

using System;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Items
{
    public class ImportItemsConfig : AuthenticationConfiguration
    {
        private readonly Core.Types.__ExternalSync.ExternalSyncConfig _config;

        public ImportItemsConfig(Core.Types.__ExternalSync.ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        /// <summary>
        /// Throws when the sync config has no Company, so a run stops at the first read.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");

        /// <summary>
        /// If true, remove all data on company and replace with articles from api.
        /// This will clean up deleted articles.
        /// </summary>
        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;

        /// <summary>
        /// Lower bound of the modified-since filter; Run converts it to UTC before building the
        /// query.
        /// </summary>
        public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);
    }
}

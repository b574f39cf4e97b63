using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Import.DefaultPrices
{
    public class ImportDefaultPricesConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        // The first import fetches everything from here.
        private readonly DateTime _hardCodedStartDateForImport;

        public ImportDefaultPricesConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
            _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
        }

        public int CompanyId => _config.Company();
        public bool Resync => _config.IsResync();
        /// <summary>
        /// The fixed start date is passed as the fallback for the fetch date.
        /// </summary>
        public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);

        // Import all Base prices when the resync button is pressed
        // Import all Base price when using a config without sync settings
        // In all other cases, import only changed Base prices from the Visma.net endpoint ("/customerSalesPrice")
        public bool AllBasePrices => _config.IsResync() || !_config.Sync.HasValue;

        /// <summary>
        /// Parameter5 names the default price list.
        /// </summary>
        public string BasePriceListDescription =>  _config.Parameter5;
    }
}

/*
 * Supplier import settings built on AuthenticationConfiguration, which receives the same sync
 * config; only the company id is added here.
 */
using System;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Suppliers
{
    public class ImportSuppliersConfig : AuthenticationConfiguration
    {
        private readonly Core.Types.__ExternalSync.ExternalSyncConfig _config;

        public ImportSuppliersConfig(Core.Types.__ExternalSync.ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        /// <summary>
        /// Read on every access; a missing Company throws here, not when the config is built.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
    }
}

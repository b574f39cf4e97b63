using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId
{
    /// <summary>
    /// Exposes the readback settings from the sync config. Parameter1 to Parameter4 map as in the
    /// import configs.
    /// </summary>
    public class ReadbackConfig : IReadbackConfig
    {
        private readonly ExternalSyncConfig _config;

        /// <summary>
        /// Company id.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");

        /// <summary>
        /// Base url to Visma EEkonomi.
        /// </summary>
        public string BaseUrl => _config.Parameter1;

        /// <summary>
        /// Client id.
        /// </summary>
        public string ClientId => _config.Parameter2;

        /// <summary>
        /// Client secret.
        /// </summary>
        public string ClientSecret => _config.Parameter3;
        /// <summary>
        /// Base url to Visma EEkonomi identity
        /// </summary>
        public string IdentityBaseUrl => _config.Parameter4;

        public ReadbackConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}

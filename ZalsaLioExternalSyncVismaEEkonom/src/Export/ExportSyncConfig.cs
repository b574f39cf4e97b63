/*
 * Wraps a generic ExternalSyncConfig so export code can read its numbered parameter slots under
 * meaningful property names. Each property reads the wrapped config on every access, so nothing is
 * cached.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export
{
    public class ExportSyncConfig
    {
        public static readonly string SPIRIS_BASE_URL = ZalsaLio.Core.Types.OutsideHost.Url("https://vlsapi.vismaonline.com");
        public static readonly string AUTH_BASE_URL = ZalsaLio.Core.Types.OutsideHost.Url("https://identity.vismaonline.com");

        private readonly ExternalSyncConfig _config;

        public string SpirisBaseUrl => SPIRIS_BASE_URL;
        public string AuthBaseUrl => AUTH_BASE_URL;

        public int CompanyId
        {
            // Company is nullable on the wrapped config, and reading CompanyId when it is unset
            // throws instead of returning a default such as 0.
            get => _config.Company ?? throw new NullReferenceException("Company is null");
        }

        public string BaseUrl => _config.Parameter1;

        public string ClientId => _config.Parameter2;

        public string ClientSecret => _config.Parameter3;

        public string IdentityBaseUrl => _config.Parameter4;

        public string PrivateCustomerVatPercentage => _config.Parameter5;

        /// <summary>
        /// Only the exact string "1" enables attachments; null, empty, "0" or "true" all read as
        /// disabled.
        /// </summary>
        public bool ExportInvoiceAttachmentEnabled => _config.Parameter6 == "1";

        public ExportSyncConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}

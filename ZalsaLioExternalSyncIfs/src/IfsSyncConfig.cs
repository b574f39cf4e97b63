using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Ifs.ApiClients;

namespace ZalsaLio.ExternalSync.Ifs
{
    /// <summary>
    /// One Ifs sync configuration row decoded into typed settings, shared by all Ifs sync types
    ///
    /// Type-specific extraction is declared by derived types using the constructor's expressions
    ///     BaseUrl = RequiredUrl(config.Parameter4, "external_sync_config.str_parameter4 (BaseUrl)");
    /// </summary>
    public abstract class IfsSyncConfig : IIfsApiConfiguration
    {
        /// <summary>
        /// Leaves every setting at its default and runs no validation; the parameterless
        /// IfsCustomerConfig constructor relies on this.
        /// </summary>
        protected IfsSyncConfig() { }

        /// <summary>
        /// Decoded in IfsCustomerConfig.Create
        /// </summary>
        protected IfsSyncConfig(ExternalSyncConfig config)
        {
            ExternalSyncConfigId = config.Id;
            Resync = config.Resync;
            // Resync, a sync that has never run, or a Sync equal to DateTime.MinValue all fall
            // back to Created, and to DateTime.MinValue if Created is null too. FetchFrom is
            // therefore set even in resync mode.
            FetchFrom = Resync || config.Sync == null || config.Sync.Value == DateTime.MinValue
                ? config.Created ?? DateTime.MinValue
                : config.Sync.Value;

            // The pattern both rejects a null company and unwraps the value.
            if (config.Company is not int company)
                throw new ArgumentException("external_sync_config.int_company is required");
            CompanyId = company;

            // AuthUrl is validated as an absolute URL first, so the realm check below never sees
            // null.
            AuthUrl = RequiredUrl(config.Parameter1, "external_sync_config.str_parameter1 (AuthUrl)");
            ClientId = Required(config.Parameter2, "external_sync_config.str_parameter2 (ClientId)");
            ClientSecret = Required(config.Parameter3, "external_sync_config.str_parameter3 (ClientSecret)");

            // IFS customer accounts live in a realm, so the authentication base URL points at the realm
            // and the token endpoint is <AuthUrl>/protocol/openid-connect/token, e.g
            //     https://customer.ifs.cloud/auth/realms/realmName
            if (AuthUrl.IndexOf("/realms/", StringComparison.OrdinalIgnoreCase) < 0)
                throw new ArgumentException(
                    "external_sync_config.str_parameter1 (AuthUrl) must be the realm URL, e.g. https://customer.ifs.cloud/auth/realms/realm, was " + AuthUrl);
        }

        protected static string Required(string value, string name)
        {
            if (string.IsNullOrWhiteSpace(value))
                throw new ArgumentException(name + " is required");
            // Trimmed so stray whitespace never reaches URLs, credentials or the report name.
            return value.Trim();
        }

        protected static string RequiredUrl(string value, string name)
        {
            var url = Required(value, name);
            // Only absolute http and https URLs pass; relative paths and other schemes throw. The
            // trimmed string is returned, not the parsed Uri.
            if (!Uri.TryCreate(url, UriKind.Absolute, out var uri)
                || (uri.Scheme != Uri.UriSchemeHttps && uri.Scheme != Uri.UriSchemeHttp))
                throw new ArgumentException(name + " must be an absolute URL, was " + url);
            return url;
        }

        public int ExternalSyncConfigId { get; set; }

        /// <summary>
        /// True imports every customer of the company instead of the delta
        ///
        /// FetchFrom (from created or last sync) is always used by the delta import
        /// </summary>
        public bool Resync { get; set; }

        /// <summary>
        /// The delta filter used unless the sync runs in resync mode
        /// Created when this sync has not yet been run, otherwise the last sync time
        /// </summary>
        public DateTime FetchFrom { get; set; }

        /// <summary>
        /// The company the customers are imported into
        /// </summary>
        public int CompanyId { get; set; }

        /// <summary>
        /// The IFS authentication base URL, the token endpoint is this URL plus protocol/openid-connect/token
        /// </summary>
        public string AuthUrl { get; set; }

        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
    }
}

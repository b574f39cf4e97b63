using ZalsaLio.Core.Types.__ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.MicrosoftEntra
{
    /// <summary>
    /// Settings read from one external_sync_config row. USERS_NEXT_LINK_PARAMETER_NAME must name
    /// the same column that Create reads as Parameter15, or the saved link is never read back.
    /// </summary>
    public class UsersSyncConfig
    {
        /// <summary>
        /// We use this parameter to save the latest "next-link" from a sync. The "next-link" is a link to the next
        /// batch of users that changed since the last sync.
        /// </summary>
        public const string USERS_NEXT_LINK_PARAMETER_NAME = "str_parameter15";

        /// <summary>
        /// Throws ArgumentException when the company or parameters 1 to 3 are null. The values are
        /// trimmed, so a value of only spaces passes as an empty string.
        /// </summary>
        public static UsersSyncConfig Create(ExternalSyncConfig config)
        {
            var result = new UsersSyncConfig
            {
                ExternalSyncConfigId = config.Id,
                Resync = config.Resync
            };
            var companyId = config.Company ?? throw new ArgumentException("external_sync_config.int_company is required");
            var tenantId = config.Parameter1?.Trim() ?? throw new ArgumentException("external_sync_config.str_parameter1 (TenantId) is required");
            var clientId = config.Parameter2?.Trim() ?? throw new ArgumentException("external_sync_config.str_parameter2 (ClientId) is required");
            var clientSecret = config.Parameter3?.Trim() ?? throw new ArgumentException("external_sync_config.str_parameter3 (ClientSecret) is required");
            result.CompanyId = companyId;
            result.TenantId = tenantId;
            result.ClientId = clientId;
            result.ClientSecret = clientSecret;
            // Only the exact string "1" enables it. Null, "true" or " 1" leave it false.
            result.SyncManagers = config.Parameter4 == "1";
            // A blank or whitespace link becomes null, which makes GetUsers do a full fetch.
            result.UsersNextLink = string.IsNullOrWhiteSpace(config.Parameter15) ? null : config.Parameter15;
            return result;
        }

        /// <summary>
        /// external_sync_config PK
        /// </summary>
        public int ExternalSyncConfigId { get; set; } = default!;

        /// <summary>
        /// If config.Resync is set, we will resync all users, otherwise we sync only since the last sync (by using the saved "next link")
        /// </summary>
        public bool Resync { get; set; } = default!;


        /// <summary>
        /// external_sync_config.int_company
        /// </summary>
        public int CompanyId { get; set; } = default!;

        /// <summary>
        /// external_sync_config.str_parameter1
        /// </summary>
        public string TenantId { get; set; } = default!;

        /// <summary>
        /// external_sync_config.str_parameter2
        /// </summary>
        public string ClientId { get; set; } = default!;

        /// <summary>
        /// external_sync_config.str_parameter3
        /// </summary>
        public string ClientSecret { get; set; } = default!;

        /// <summary>
        /// external_sync_config.str_parameter4
        /// </summary>
        public bool SyncManagers { get; set; } = default!;

        /// <summary>
        /// external_sync_config.str_parameter15
        /// The link from the last sync (if any)
        /// </summary>
        public string? UsersNextLink { get; set; } = default!;
    }
}

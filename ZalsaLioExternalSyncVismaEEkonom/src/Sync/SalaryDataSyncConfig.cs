/*
 * Holds the validated settings for one salary data sync; Create builds them from a generic
 * ExternalSyncConfig.
 */
using System;
using System.IO;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Sync
{
    public class SalaryDataSyncConfig
    {
        /// <summary>
        /// Both base URLs are computed once, at type initialisation, by passing fixed hosts through
        /// OutsideHost.Url. The instance properties below just return them.
        /// </summary>
        public static readonly string API_BASE_URL = ZalsaLio.Core.Types.OutsideHost.Url(@"https://vlsapi.vismaonline.com");
        public static readonly string AUTH_BASE_URL = ZalsaLio.Core.Types.OutsideHost.Url(@"https://identity.vismaonline.com");

        public static SalaryDataSyncConfig Create(ExternalSyncConfig config)
        {
            // Company, Parameter1 and Parameter2 must be non-null, or an InvalidDataException
            // names the missing one; an empty string passes this check. Sync may be null and is
            // copied as the fetch start.
            return new SalaryDataSyncConfig
            {
                CompanyId = config.Company ?? throw new InvalidDataException("CompanyId must be defined"),
                ClientId = config.Parameter1 ?? throw new InvalidDataException("Client ID (str_parameter1) must be defined"),
                ClientSecret = config.Parameter2 ?? throw new InvalidDataException("Client Secret (str_parameter2) must be defined"),
                FetchFrom = config.Sync
            };
        }

        public string ApiBaseUrl => API_BASE_URL;
        public string AuthBaseUrl => AUTH_BASE_URL;
        public int CompanyId { get; set; }
        /// <summary>
        /// null! only silences the nullable warning, and Create always assigns a value.
        /// </summary>
        public string ClientId { get; set; } = null!;
        public string ClientSecret { get; set; } = null!;
        public DateTime? FetchFrom { get; set; }
    }
}

/*
 * Derives the sync settings from one ExternalSyncConfig record plus the system options. Every
 * property is computed again on each access.
 */
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.Import
{
    public class SupplierInvoiceSyncConfig: ISupplierInvoiceSyncConfig
    {
        private readonly ExternalSyncConfig _config;
        private readonly ISystemOptions _systemOptions;

        public int? CompanyId => _config.Company;

        public bool IsResync => _config.Resync;

        public DateTime? FetchFrom => _config.LastRunCompleted;

        /// <summary>
        /// Trims, then splits on commas and drops empty entries; " a,,b " gives ["a","b"], but "a,
        /// b" keeps the space as " b". A null Parameter1 throws.
        /// </summary>
        public string[] PeppolIds => _config.Parameter1.Trim().Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

        /// <summary>
        /// The result is ApiAdmin with "api/" appended directly, with no separator added.
        /// </summary>
        public string BaseUrl => _systemOptions.ApiAdmin + "api/";

        public ReferenceType ReferenceType => GetReferenceType(_config.Parameter2);

        public SupplierInvoiceSyncConfig(ExternalSyncConfig config, ISystemOptions systemOptions)
        {
            _config = config;
            _systemOptions = systemOptions;
        }

        /// <summary>
        /// Exact string match: "0" gives Project, "1" gives Workorder, and any other value,
        /// including null or " 1", gives OrderInformation.
        /// </summary>
        private ReferenceType GetReferenceType(string input)
        {
            switch (input)
            {
                case "0":
                    return ReferenceType.Project;
                case "1":
                    return ReferenceType.Workorder;

                default:
                    return ReferenceType.OrderInformation;
                
            }

        }
    }
}

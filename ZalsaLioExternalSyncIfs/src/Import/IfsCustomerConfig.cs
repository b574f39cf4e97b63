using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Ifs.Import
{
    /// <summary>
    /// Decodes the configuration row of an Ifs customer sync, e.g
    ///     AuthUrl:       https://customer.ifs.cloud/auth/realms/realmName       (str_parameter1)
    ///     ClientId:      &lt;client id&gt;                                         (str_parameter2)
    ///     ClientSecret:  &lt;client secret&gt;                                     (str_parameter3)
    ///     BaseUrl:       https://api.eu1.ifs.cloud/&lt;realm&gt;/int/main             (str_parameter4)
    ///     QuickReportId: MyReport                                               (str_parameter5)
    /// </summary>
    public class IfsCustomerConfig : IfsSyncConfig
    {
        /// <summary>
        /// Throws ArgumentException on the first missing or malformed parameter. The base settings
        /// are checked before BaseUrl and QuickReportId.
        /// </summary>
        public static IfsCustomerConfig Create(ExternalSyncConfig config)
        {
            return new IfsCustomerConfig(config);
        }

        /// <summary>
        /// Leaves every setting unset and skips all validation.
        /// </summary>
        public IfsCustomerConfig() { }

        private IfsCustomerConfig(ExternalSyncConfig config) : base(config)
        {
            // QuickReportId is required below even for resync runs, which never read the quick
            // report.
            BaseUrl = RequiredUrl(config.Parameter4, "external_sync_config.str_parameter4 (BaseUrl)");

            // The name part of QuickReports.svc/QuickReport_<name>() used for delta imports
            QuickReportId = Required(config.Parameter5, "external_sync_config.str_parameter5 (QuickReportId)");
        }

        public string BaseUrl { get; set; }

        /// <summary>
        /// The name part of QuickReports.svc/QuickReport_&lt;name&gt;(), containing the columns C1_CUSTOMER_ID and
        /// C2_LAST_MODIFIED_TIME_, the delta source of the import, resync reads CustomerHandling.svc/CustomerInfoSet instead
        /// </summary>
        public string QuickReportId { get; set; }
    }
}

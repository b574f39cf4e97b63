/*
 * Shared string keys for looking up stored settings, grouped by concern: project number
 * formatting, default article and price list choices, a mail API key, file manager path and usage
 * figures, portal login, system identity, and integration connection and transfer credentials.
 * Because callers use these constants rather than their own literals, they all share one spelling.
 * Changing a value here changes which stored setting every caller reads. Spelling is not uniform
 * (some keys drop underscores), so lookups must use the constants exactly.
 */
namespace ZalsaLio.Core.SharedKernel.Constants
{
    public class MetaSetting
    {
        public const string PROJECT_FORMAT_0_LENGTH = "project_format_0_length";
        public const string PROJECT_FORMAT_1_LENGTH = "project_format_1_length";
        public const string PROJECT_FORMAT_2_SINGLE_SERIES = "project_format_2_single_series";
        public const string PROJECT_FORMAT_2_START_VALUE = "project_format_2_start_value";
        public const string PROJECT_FORMAT_WITHOUT_DASH = "project_format_without_dash";
        
        public const string DEFAULT_ARTICLE_CATEGORY = "default_article_category";
        public const string DEFAULT_ARTICLE_TYPE = "default_article_type";
        public const string CUSTOMER_DEFAULT_PRICE_LIST = "customer_default_pricelist";
        
        public const string POSTMARK_API_KEY = "system_postmark_api_key";
        
        public const string FILE_MANAGER_BASE_PATH = "filemanagerbasepath";
        public const string FILE_MANAGER_DISK_SPACE = "filemanager_diskspace";
        public const string FILE_MANAGER_LAST_UPDATED = "filemanager_lastupdated";
        public const string FORCE_OUTGOING_EMAIL_TO = "force_outgoing_email_to";
        
        public const string LOGIN_PORTAL_ADMIN_ACTIVE = "login_portaladmin_active";
        public const string SYSTEM_PORTAL_ADMIN_COMPANY_ID = "system_portaladmin_companyid";
        public const string SYSTEM_PORTAL_ADMIN_ENDPOINT_ID = "system_portaladmin_endpointid";
        public const string SYSTEM_COMPANY_NAME = "system_companyname";
        public const string SYSTEM_COUNTRY_CODE = "system_country_code";
        public const string SYSTEM_ID = "systemid";
        public const string SYSTEM_VAT_NUMBER = "system_vat_number";
        
        //ISA
        public const string SYSTEM_ISA_ACTIVE = "system_isa_active";
        public const string SYSTEM_ISA_CONNECTION_STRING = "system_isa_connectionstring";
        
        //FTP
        public const string SYSTEM_PEPPOL_FTP_PREFIX = "system_peppol_ftp_";
        /// <summary>
        /// These four keys all begin with the prefix constant declared just above. That prefix is
        /// not a key itself, but it lets code match this whole group by prefix instead of naming
        /// each key.
        /// </summary>
        public const string SYSTEM_PEPPOL_FTP_HOST = "system_peppol_ftp_host";
        public const string SYSTEM_PEPPOL_FTP_USERNAME = "system_peppol_ftp_username";
        public const string SYSTEM_PEPPOL_FTP_PASSWORD = "system_peppol_ftp_password";
        public const string SYSTEM_PEPPOL_FTP_TOFOLDER = "system_peppol_ftp_tofolder";
    }
}

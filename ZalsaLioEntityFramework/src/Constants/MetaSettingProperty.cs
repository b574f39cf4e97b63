/*
 * Holds the str_property keys used to look up meta_setting rows through MetaSetting.GetSetting.
 * Each constant must match the stored key exactly, because the lookup uses a case-sensitive ==
 * comparison.
 */
namespace ZalsaLio.EntityFramework.Constants
{
    public class MetaSettingProperty
    {
        /// <summary>
        /// ProjectString.Generate reads the two length keys and PROJECT_FORMAT_WITHOUT_DASH, and
        /// falls back to "0" when a row is missing.
        /// </summary>
        public const string PROJECT_FORMAT_0_LENGTH = "project_format_0_length";
        public const string PROJECT_FORMAT_1_LENGTH = "project_format_1_length";
        public const string PROJECT_FORMAT_2_SINGLE_SERIES = "project_format_2_single_series";
        public const string PROJECT_FORMAT_2_START_VALUE = "project_format_2_start_value";
        public const string PROJECT_FORMAT_WITHOUT_DASH = "project_format_without_dash";

        public const string DEFAULT_ARTICLE_CATEGORY = "default_article_category";
        public const string DEFAULT_ARTICLE_TYPE = "default_article_type";

        public const string FILEMANAGER_BASE_PATH = "filemanagerbasepath";

        public const string CUSTOMER_DEFAULT_PRICELIST = "customer_default_pricelist";

        public const string SYSTEM_ID = "systemid";

        public const string POSTMARK_API_KEY = "system_postmark_api_key";

        public const string FILEMANAGER_DISKSPACE = "filemanager_diskspace";
        public const string FILEMANAGER_LASTUPDATED = "filemanager_lastupdated";

        public const string FORCE_OUTGOING_EMAIL_TO = "force_outgoing_email_to";
        public const string SYSTEM_EMAIL = "system_email";
    }
}

/*
 * Holds string keys grouped by entity, and within each nested class the keys share one lowercase
 * prefix such as "workorder_", "salesman_" or "timereport_". Every key is a const, so its value is
 * compiled into any code that reads it, and a changed value only reaches that code once it is
 * rebuilt. Member names do not always spell out their values, so code that needs the raw string
 * should take it from the constant and not rebuild it from the name. A few values appear under two
 * different names.
 */
namespace ZalsaLio.Core.SharedKernel.Constants
{
    /// <summary>
    /// The struct carries no instance data: its members are constants and nested classes, reached
    /// as PropertyName.Workorder.ID, PropertyName.Salesman.NAME and so on.
    /// </summary>
    public struct PropertyName
    {
        // Salesman
        public const string SALESMAN_CUSTOM1 = "salesman_custom1";
        /// <summary>
        /// These outer salesman keys hold the same strings as Salesman.CUSTOM1 to CUSTOM9 in the
        /// nested class, so code that receives only the string cannot tell which constant produced
        /// it.
        /// </summary>
        public const string SALESMAN_CUSTOM2 = "salesman_custom2";
        public const string SALESMAN_CUSTOM3 = "salesman_custom3";
        public const string SALESMAN_CUSTOM4 = "salesman_custom4";
        public const string SALESMAN_CUSTOM5 = "salesman_custom5";
        public const string SALESMAN_CUSTOM6 = "salesman_custom6";
        public const string SALESMAN_CUSTOM7 = "salesman_custom7";
        public const string SALESMAN_CUSTOM8 = "salesman_custom8";
        public const string SALESMAN_CUSTOM9 = "salesman_custom9";
        /// <summary>
        /// SALESMAN_GROUP, SALESMAN_SALARYTYPE and SALESMAN_CATEGORY equal Salesman.GROUP,
        /// Salesman.SALARY_TYPE and Salesman.CATEGORY, so changing one of a pair without the other
        /// splits a key that is currently shared.
        /// </summary>
        public const string SALESMAN_GROUP = "salesman_group";
        public const string SALESMAN_SALARYTYPE = "salesman_salarytype";
        public const string SALESMAN_CATEGORY = "salesman_category";


        // Access
        public const string ACCESS_NAME = "access_name";
        /// <summary>
        /// The value differs from "access_name" only by the inserted "group", so a comparison on
        /// the leading "access" would match both keys.
        /// </summary>
        public const string ACCESSGROUP_NAME = "accessgroup_name";

        /// <summary>
        /// Member names mix upper case (UNIT) with Pascal case (Supplier, Category), but every
        /// value uses the lowercase "article_" prefix.
        /// </summary>
        public class Article
        {
            public const string UNIT = "article_unit";
            public const string Supplier = "article_supplier";
            public const string Category = "article_category";
        }

        /// <summary>
        /// Every value here starts with "workorder_". Declaration order is not alphabetical, and it
        /// has no effect because consts are looked up by name.
        /// </summary>
        public class Workorder
        {
            public const string POSTCODE = "workorder_postcode";
            public const string ASSIGNER = "workorder_assigner";
            public const string BUYER_EMAIL = "workorder_buyeremail";
            public const string CITY = "workorder_city";
            public const string COMMENT = "workorder_comment";
            public const string COMPANY = "workorder_company";
            public const string CONTACT_EMAIL = "workorder_contactemail";
            public const string CONTACT_PERSON = "workorder_contactperson";
            public const string CONTACT_PHONE = "workorder_contactphone";
            /// <summary>
            /// CREATED, CREATED_YEAR and CREATED_YEAR_MONTH form one family: "workorder_created" is
            /// a prefix of the other two, so a starts-with test on it also matches them.
            /// </summary>
            public const string CREATED = "workorder_created";
            public const string CREATED_YEAR = "workorder_created_year";
            /// <summary>
            /// The name splits YEAR and MONTH but the value writes "yearmonth" as one word, giving
            /// "workorder_created_yearmonth".
            /// </summary>
            public const string CREATED_YEAR_MONTH = "workorder_created_yearmonth";
            /// <summary>
            /// CUSTOM1 to CUSTOM30 follow the pattern "workorder_custom" plus the number, for
            /// example CUSTOM12 gives "workorder_custom12".
            /// </summary>
            public const string CUSTOM1 = "workorder_custom1";
            /// <summary>
            /// CUSTOM3 is declared before CUSTOM2, yet each value still carries its own name's
            /// number, so the order of these lines does not matter.
            /// </summary>
            public const string CUSTOM3 = "workorder_custom3";
            public const string CUSTOM2 = "workorder_custom2";
            public const string CUSTOM4 = "workorder_custom4";
            public const string CUSTOM5 = "workorder_custom5";
            public const string CUSTOM6 = "workorder_custom6";
            public const string CUSTOM7 = "workorder_custom7";
            public const string CUSTOM8 = "workorder_custom8";
            public const string CUSTOM9 = "workorder_custom9";
            public const string CUSTOM10 = "workorder_custom10";
            public const string CUSTOM11 = "workorder_custom11";
            public const string CUSTOM12 = "workorder_custom12";
            public const string CUSTOM13 = "workorder_custom13";
            public const string CUSTOM14 = "workorder_custom14";
            public const string CUSTOM15 = "workorder_custom15";
            public const string CUSTOM16 = "workorder_custom16";
            public const string CUSTOM17 = "workorder_custom17";
            public const string CUSTOM18 = "workorder_custom18";
            public const string CUSTOM19 = "workorder_custom19";
            public const string CUSTOM20 = "workorder_custom20";
            public const string CUSTOM21 = "workorder_custom21";
            public const string CUSTOM22 = "workorder_custom22";
            public const string CUSTOM23 = "workorder_custom23";
            public const string CUSTOM24 = "workorder_custom24";
            public const string CUSTOM25 = "workorder_custom25";
            public const string CUSTOM26 = "workorder_custom26";
            public const string CUSTOM27 = "workorder_custom27";
            public const string CUSTOM28 = "workorder_custom28";
            public const string CUSTOM29 = "workorder_custom29";
            public const string CUSTOM30 = "workorder_custom30";
            /// <summary>
            /// The text series drops the underscore from the name: CUSTOM_TEXT7 gives
            /// "workorder_customtext7", not "workorder_custom_text7".
            /// </summary>
            public const string CUSTOM_TEXT1 = "workorder_customtext1";
            public const string CUSTOM_TEXT2 = "workorder_customtext2";
            /// <summary>
            /// CUSTOM_TEXT4 sits before CUSTOM_TEXT3, and as with CUSTOM3 each value matches its
            /// own number.
            /// </summary>
            public const string CUSTOM_TEXT4 = "workorder_customtext4";
            public const string CUSTOM_TEXT3 = "workorder_customtext3";
            public const string CUSTOM_TEXT5 = "workorder_customtext5";
            public const string CUSTOM_TEXT6 = "workorder_customtext6";
            public const string CUSTOM_TEXT7 = "workorder_customtext7";
            public const string CUSTOM_TEXT8 = "workorder_customtext8";
            public const string CUSTOM_TEXT9 = "workorder_customtext9";
            public const string CUSTOM_TEXT10 = "workorder_customtext10";
            public const string CUSTOM_TEXT11 = "workorder_customtext11";
            public const string CUSTOM_TEXT12 = "workorder_customtext12";
            public const string CUSTOM_TEXT13 = "workorder_customtext13";
            public const string CUSTOM_TEXT14 = "workorder_customtext14";
            public const string CUSTOM_TEXT15 = "workorder_customtext15";
            public const string CUSTOM_TEXT16 = "workorder_customtext16";
            public const string CUSTOM_TEXT17 = "workorder_customtext17";
            public const string CUSTOM_TEXT18 = "workorder_customtext18";
            public const string CUSTOM_TEXT19 = "workorder_customtext19";
            public const string CUSTOM_TEXT20 = "workorder_customtext20";
            public const string CUSTOM_TEXT21 = "workorder_customtext21";
            public const string CUSTOM_TEXT22 = "workorder_customtext22";
            public const string CUSTOM_TEXT23 = "workorder_customtext23";
            public const string CUSTOM_TEXT24 = "workorder_customtext24";
            public const string CUSTOM_TEXT25 = "workorder_customtext25";
            public const string CUSTOM_TEXT26 = "workorder_customtext26";
            public const string CUSTOM_TEXT27 = "workorder_customtext27";
            public const string CUSTOM_TEXT28 = "workorder_customtext28";
            public const string CUSTOM_TEXT29 = "workorder_customtext29";
            public const string CUSTOM_TEXT30 = "workorder_customtext30";
            /// <summary>
            /// These five keys share the prefix "workorder_days_", followed by the two words that
            /// appear in each name, joined by an underscore.
            /// </summary>
            public const string DAYS_AVSLUTAD_FAKTURERAD = "workorder_days_avslutad_fakturerad";
            public const string DAYS_LASTTIMEREPORT_FAKTURERAD = "workorder_days_lasttimereport_fakturerad";
            public const string DAYS_NYINKOMMEN_AVSLUTAD = "workorder_days_nyinkommen_avslutad";
            public const string DAYS_NYINKOMMEN_FAKTURERAD = "workorder_days_nyinkommen_fakturerad";
            public const string DAYS_NYINKOMMEN_PAGAENDE = "workorder_days_nyinkommen_pagaende";
            public const string DEBIT_METHOD = "workorder_debitmethod";
            public const string DESCRIPTION = "workorder_description";
            /// <summary>
            /// "workorder_first_scheme" is a prefix of FIRST_SCHEME_DATE's value, which only a
            /// starts-with comparison would confuse.
            /// </summary>
            public const string FIRST_SCHEME = "workorder_first_scheme";
            public const string FIRST_SCHEME_DATE = "workorder_first_scheme_date";
            /// <summary>
            /// FLAGS is a separate key from the manual pre-invoice line FLAGS key, which uses its
            /// own "preinvoice_line_manual_" prefix.
            /// </summary>
            public const string FLAGS = "workorder_flags";
            public const string GUIDEOPTION = "workorder_guideoption";
            public const string HASSPLITREFERENCE = "workorder_hassplitreference";
            public const string ID = "workorder_id";
            public const string INVOICED = "workorder_invoiced";
            public const string LATITUDE = "workorder_latitude";
            public const string LONGITUDE = "workorder_longitude";
            public const string MANAGER = "workorder_manager";
            public const string MODIFIED = "workorder_modified";
            public const string OFFICE = "workorder_office";
            public const string ORDER_MARKING = "workorder_ordermarking";
            public const string ORDER_TYPE = "workorder_ordertype";
            public const string PRICE = "workorder_price";
            /// <summary>
            /// PROJECT0, PROJECT1 and PROJECT2 differ only in their trailing digit, and Project has
            /// the same three with a "project_" prefix.
            /// </summary>
            public const string PROJECT0 = "workorder_project0";
            public const string PROJECT1 = "workorder_project1";
            public const string PROJECT2 = "workorder_project2";
            public const string SALESMAN = "workorder_salesman";
            public const string SCHEME_EXISTS = "workorder_scheme_exists";
            public const string SPLIT_REFERENCE = "workorder_splitreference";
            public const string START = "workorder_start";
            public const string STATUS = "workorder_status";
            /// <summary>
            /// STATUS0 to STATUS6 are separate keys from STATUS: for example STATUS3 gives
            /// "workorder_status3", while STATUS gives "workorder_status".
            /// </summary>
            public const string STATUS0 = "workorder_status0";
            public const string STATUS1 = "workorder_status1";
            public const string STATUS2 = "workorder_status2";
            public const string STATUS3 = "workorder_status3";
            public const string STATUS4 = "workorder_status4";
            public const string STATUS5 = "workorder_status5";
            public const string STATUS6 = "workorder_status6";
            /// <summary>
            /// The value "workorder_str_project" does not follow the name PROJECT_NUMBER, so search
            /// for this string, not the name, when tracing where the key appears in data.
            /// </summary>
            public const string PROJECT_NUMBER = "workorder_str_project";
            public const string TIME = "workorder_time";
            public const string TIME_END = "workorder_time_end";
            public const string TIME_START = "workorder_time_start";
            public const string WORKINGSITE = "workorder_workingsite";
            /// <summary>
            /// EXTERNAL_SYSTEM and EXTERNAL_REFERENCE write their values without an inner
            /// underscore, unlike TimeReport's "timereport_external_system" and
            /// "timereport_external_reference".
            /// </summary>
            public const string EXTERNAL_SYSTEM = "workorder_externalsystem";
            public const string EXTERNAL_REFERENCE = "workorder_externalreference";
            /// <summary>
            /// Underscore placement varies in the SEPARATE keys: "invoicemarkingseparate" and
            /// "pricelistseparate" have none, while "invoicename_separate", "buyername_separate"
            /// and the other buyer keys have one.
            /// </summary>
            public const string INVOICE_MARKING_SEPARATE = "workorder_invoicemarkingseparate";
            public const string PRICE_LIST_SEPARATE = "workorder_pricelistseparate";
            public const string CUSTOMER_NUMBER = "workorder_customernumber";
            /// <summary>
            /// The value "workorder_no_separate" does not contain the word "corporate" from the
            /// constant's name.
            /// </summary>
            public const string CORPORATE_NO_SEPARATE = "workorder_no_separate";
            public const string INVOICE_NAME_SEPARATE = "workorder_invoicename_separate";
            /// <summary>
            /// PRICE_LIST gives "workorder_price_list" with an underscore, while
            /// PRICE_LIST_SEPARATE gives "workorder_pricelistseparate" and Project.PRICE_LIST gives
            /// "project_pricelist".
            /// </summary>
            public const string PRICE_LIST = "workorder_price_list";
            public const string BUYER_NAME_SEPARATE = "workorder_buyername_separate";
            public const string BUYER_PHONE_SEPARATE = "workorder_buyerphone_separate";
            public const string BUYER_EMAIL_SEPARATE = "workorder_buyeremail_separate";
        }

        /// <summary>
        /// Every value here starts with "preinvoice_line_manual_", so these keys cannot collide
        /// with the "timereport_line_" keys of TimeReport.
        /// </summary>
        public class PreInvoiceLineManual
        {
            public const string DATE = "preinvoice_line_manual_date";
            public const string NO_COST = "preinvoice_line_manual_nocost";
            public const string PRICE_BUY = "preinvoice_line_manual_pricebuy";
            public const string COMPANY = "preinvoice_line_manual_company";
            public const string ARTICLE_NO = "preinvoice_line_manual_articleno";
            /// <summary>
            /// Unlike the other keys in this class, this value contains an uppercase letter, so a
            /// case-sensitive comparison must use exactly "preinvoice_line_manual_Name".
            /// </summary>
            public const string NAME = "preinvoice_line_manual_Name";
            public const string QUANTITY = "preinvoice_line_manual_quantity";
            public const string UNIT_NAME = "preinvoice_line_manual_unitname";
            public const string UNIT = "preinvoice_line_manual_unit";
            public const string PRICE = "preinvoice_line_manual_price";
            public const string DISCOUNT = "preinvoice_line_manual_discount";
            public const string EXCLUDE = "preinvoice_line_manual_exclude";
            public const string FLAGS = "preinvoice_line_manual_flags";
            public const string SUMMARY_EXTRA = "preinvoice_line_manual_summaryextra";
            public const string PRODUCT_TYPE = "preinvoice_line_manual_producttype";
            /// <summary>
            /// This is a distinct string from Workorder.ID ("workorder_id"), even though both names
            /// refer to a workorder id.
            /// </summary>
            public const string WORKORDER_ID = "preinvoice_line_manual_workorderid";
            public const string SUPPLIER = "preinvoice_line_manual_supplier";
            /// <summary>
            /// The imported keys here write "importedarticleno" and "importedname" as single words,
            /// while TimeReport writes "imported_articleno" and "imported_name" with an underscore.
            /// </summary>
            public const string IMPORTED_ARTICLE_NO = "preinvoice_line_manual_importedarticleno";
            public const string IMPORTED_NAME = "preinvoice_line_manual_importedname";
        }

        /// <summary>
        /// Every value here starts with "salesman_". Several of them equal the outer SALESMAN_
        /// constants declared at the top of PropertyName.
        /// </summary>
        public class Salesman
        {
            public const string POSITION = "salesman_position";
            public const string ID = "salesman_id";
            /// <summary>
            /// GROUP has the same value as the outer SALESMAN_GROUP, so the two constants can be
            /// used interchangeably wherever only the string matters.
            /// </summary>
            public const string GROUP = "salesman_group";
            public const string STATUS = "salesman_status";
            public const string OFFICE = "salesman_office";
            public const string COMPANY = "salesman_company";
            public const string NAME = "salesman_name";
            public const string SUPERVISOR = "salesman_supervisor";
            public const string STATUS_TEXT = "salesman_statustext";
            /// <summary>
            /// CORPORATE_NO gives "salesman_corporateno" with no underscore, the same form as
            /// Project.CORPORATENO.
            /// </summary>
            public const string CORPORATE_NO = "salesman_corporateno";
            public const string MOBILE = "salesman_mobile";
            /// <summary>
            /// CATEGORY and SALARY_TYPE equal the outer SALESMAN_CATEGORY and SALESMAN_SALARYTYPE.
            /// The name SALARY_TYPE has an underscore that its value "salesman_salarytype" does
            /// not.
            /// </summary>
            public const string CATEGORY = "salesman_category";
            public const string SALARY_TYPE = "salesman_salarytype";
            public const string EMPLOYEE_NUMBER = "salesman_employeenumber";
            public const string EMAIL = "salesman_email";
            public const string ADDRESS1 = "salesman_address1";
            public const string ADDRESS2 = "salesman_address2";
            public const string CITY = "salesman_city";
            public const string POSTCODE = "salesman_postcode";
            public const string FAX = "salesman_fax";
            /// <summary>
            /// CUSTOM1 to CUSTOM9 repeat the outer SALESMAN_CUSTOM1 to SALESMAN_CUSTOM9 values one
            /// for one.
            /// </summary>
            public const string CUSTOM1 = "salesman_custom1";
            public const string CUSTOM2 = "salesman_custom2";
            public const string CUSTOM3 = "salesman_custom3";
            public const string CUSTOM4 = "salesman_custom4";
            public const string CUSTOM5 = "salesman_custom5";
            public const string CUSTOM6 = "salesman_custom6";
            public const string CUSTOM7 = "salesman_custom7";
            public const string CUSTOM8 = "salesman_custom8";
            public const string CUSTOM9 = "salesman_custom9";
            /// <summary>
            /// CUSTOM10 to CUSTOM30 are declared only inside this class, so no outer SALESMAN_
            /// constant gives these strings.
            /// </summary>
            public const string CUSTOM10 = "salesman_custom10";
            public const string CUSTOM11 = "salesman_custom11";
            public const string CUSTOM12 = "salesman_custom12";
            public const string CUSTOM13 = "salesman_custom13";
            public const string CUSTOM14 = "salesman_custom14";
            public const string CUSTOM15 = "salesman_custom15";
            public const string CUSTOM16 = "salesman_custom16";
            public const string CUSTOM17 = "salesman_custom17";
            public const string CUSTOM18 = "salesman_custom18";
            public const string CUSTOM19 = "salesman_custom19";
            public const string CUSTOM20 = "salesman_custom20";
            public const string CUSTOM21 = "salesman_custom21";
            public const string CUSTOM22 = "salesman_custom22";
            public const string CUSTOM23 = "salesman_custom23";
            public const string CUSTOM24 = "salesman_custom24";
            public const string CUSTOM25 = "salesman_custom25";
            public const string CUSTOM26 = "salesman_custom26";
            public const string CUSTOM27 = "salesman_custom27";
            public const string CUSTOM28 = "salesman_custom28";
            public const string CUSTOM29 = "salesman_custom29";
            public const string CUSTOM30 = "salesman_custom30";
            /// <summary>
            /// As with the other entities, the text series writes "customtext" as one word, for
            /// example CUSTOM_TEXT15 gives "salesman_customtext15".
            /// </summary>
            public const string CUSTOM_TEXT1 = "salesman_customtext1";
            public const string CUSTOM_TEXT2 = "salesman_customtext2";
            public const string CUSTOM_TEXT3 = "salesman_customtext3";
            public const string CUSTOM_TEXT4 = "salesman_customtext4";
            public const string CUSTOM_TEXT5 = "salesman_customtext5";
            public const string CUSTOM_TEXT6 = "salesman_customtext6";
            public const string CUSTOM_TEXT7 = "salesman_customtext7";
            public const string CUSTOM_TEXT8 = "salesman_customtext8";
            public const string CUSTOM_TEXT9 = "salesman_customtext9";
            public const string CUSTOM_TEXT10 = "salesman_customtext10";
            public const string CUSTOM_TEXT11 = "salesman_customtext11";
            public const string CUSTOM_TEXT12 = "salesman_customtext12";
            public const string CUSTOM_TEXT13 = "salesman_customtext13";
            public const string CUSTOM_TEXT14 = "salesman_customtext14";
            public const string CUSTOM_TEXT15 = "salesman_customtext15";
            public const string CUSTOM_TEXT16 = "salesman_customtext16";
            public const string CUSTOM_TEXT17 = "salesman_customtext17";
            public const string CUSTOM_TEXT18 = "salesman_customtext18";
            public const string CUSTOM_TEXT19 = "salesman_customtext19";
            public const string CUSTOM_TEXT20 = "salesman_customtext20";
            public const string CUSTOM_TEXT21 = "salesman_customtext21";
            public const string CUSTOM_TEXT22 = "salesman_customtext22";
            public const string CUSTOM_TEXT23 = "salesman_customtext23";
            public const string CUSTOM_TEXT24 = "salesman_customtext24";
            public const string CUSTOM_TEXT25 = "salesman_customtext25";
            public const string CUSTOM_TEXT26 = "salesman_customtext26";
            public const string CUSTOM_TEXT27 = "salesman_customtext27";
            public const string CUSTOM_TEXT28 = "salesman_customtext28";
            public const string CUSTOM_TEXT29 = "salesman_customtext29";
            public const string CUSTOM_TEXT30 = "salesman_customtext30";
            /// <summary>
            /// These account and identity keys keep the "salesman_" prefix. EXTERNAL_ID and
            /// EXTERNAL_SYSTEM use an inner underscore, as in "salesman_external_system".
            /// </summary>
            public const string USERNAME = "salesman_username";
            public const string PHONE = "salesman_phone";
            public const string DELETED = "salesman_deleted";
            public const string BADGE = "salesman_badge";
            public const string OUATHIDENTITY = "salesman_oauthidentity";
            public const string QUICKLOGINHASH = "salesman_quickloginhash";
            public const string EXTERNAL_ID = "salesman_external_id";
            public const string EXTERNAL_SYSTEM = "salesman_external_system";
        }

        /// <summary>
        /// Every value here starts with "project_". The numbered custom and custom text series
        /// follow the same pattern as Workorder and Salesman.
        /// </summary>
        public class Project
        {
            public const string CUSTOM1 = "project_custom1";
            public const string CUSTOM2 = "project_custom2";
            public const string CUSTOM3 = "project_custom3";
            public const string CUSTOM4 = "project_custom4";
            public const string CUSTOM5 = "project_custom5";
            public const string CUSTOM6 = "project_custom6";
            public const string CUSTOM7 = "project_custom7";
            public const string CUSTOM8 = "project_custom8";
            public const string CUSTOM9 = "project_custom9";
            public const string CUSTOM10 = "project_custom10";
            public const string CUSTOM11 = "project_custom11";
            public const string CUSTOM12 = "project_custom12";
            public const string CUSTOM13 = "project_custom13";
            public const string CUSTOM14 = "project_custom14";
            public const string CUSTOM15 = "project_custom15";
            public const string CUSTOM16 = "project_custom16";
            public const string CUSTOM17 = "project_custom17";
            public const string CUSTOM18 = "project_custom18";
            public const string CUSTOM19 = "project_custom19";
            public const string CUSTOM20 = "project_custom20";
            public const string CUSTOM21 = "project_custom21";
            public const string CUSTOM22 = "project_custom22";
            public const string CUSTOM23 = "project_custom23";
            public const string CUSTOM24 = "project_custom24";
            public const string CUSTOM25 = "project_custom25";
            public const string CUSTOM26 = "project_custom26";
            public const string CUSTOM27 = "project_custom27";
            public const string CUSTOM28 = "project_custom28";
            public const string CUSTOM29 = "project_custom29";
            public const string CUSTOM30 = "project_custom30";
            public const string CUSTOM_TEXT1 = "project_customtext1";
            public const string CUSTOM_TEXT2 = "project_customtext2";
            public const string CUSTOM_TEXT3 = "project_customtext3";
            public const string CUSTOM_TEXT4 = "project_customtext4";
            public const string CUSTOM_TEXT5 = "project_customtext5";
            public const string CUSTOM_TEXT6 = "project_customtext6";
            public const string CUSTOM_TEXT7 = "project_customtext7";
            public const string CUSTOM_TEXT8 = "project_customtext8";
            public const string CUSTOM_TEXT9 = "project_customtext9";
            public const string CUSTOM_TEXT10 = "project_customtext10";
            public const string CUSTOM_TEXT11 = "project_customtext11";
            public const string CUSTOM_TEXT12 = "project_customtext12";
            public const string CUSTOM_TEXT13 = "project_customtext13";
            public const string CUSTOM_TEXT14 = "project_customtext14";
            public const string CUSTOM_TEXT15 = "project_customtext15";
            public const string CUSTOM_TEXT16 = "project_customtext16";
            public const string CUSTOM_TEXT17 = "project_customtext17";
            public const string CUSTOM_TEXT18 = "project_customtext18";
            public const string CUSTOM_TEXT19 = "project_customtext19";
            public const string CUSTOM_TEXT20 = "project_customtext20";
            public const string CUSTOM_TEXT21 = "project_customtext21";
            public const string CUSTOM_TEXT22 = "project_customtext22";
            public const string CUSTOM_TEXT23 = "project_customtext23";
            public const string CUSTOM_TEXT24 = "project_customtext24";
            public const string CUSTOM_TEXT25 = "project_customtext25";
            public const string CUSTOM_TEXT26 = "project_customtext26";
            public const string CUSTOM_TEXT27 = "project_customtext27";
            public const string CUSTOM_TEXT28 = "project_customtext28";
            public const string CUSTOM_TEXT29 = "project_customtext29";
            public const string CUSTOM_TEXT30 = "project_customtext30";
            /// <summary>
            /// As with Workorder.PROJECT_NUMBER, the value "project_str_project" does not follow
            /// the constant's name.
            /// </summary>
            public const string PROJECT_NUMBER = "project_str_project";
            public const string STATUS = "project_status";
            public const string DEBIT_METHOD = "project_debitmethod";
            /// <summary>
            /// These mirror Workorder.PROJECT0 to PROJECT2, with only the prefix changed from
            /// "workorder_" to "project_".
            /// </summary>
            public const string PROJECT0 = "project_project0";
            public const string PROJECT1 = "project_project1";
            public const string PROJECT2 = "project_project2";
            /// <summary>
            /// START and END give "project_start" and "project_end". Workorder has START but no
            /// END, and uses TIME_START and TIME_END for its times.
            /// </summary>
            public const string START = "project_start";
            public const string END = "project_end";
            public const string WORKINGSITE = "project_workingsite";
            public const string ASSIGNER = "project_assigner";
            public const string OFFICE = "project_office";
            public const string COMPANY = "project_company";
            public const string MODIFIED = "project_modified";
            public const string LAST_INVOICE = "project_lastinvoice";
            public const string MANAGER = "project_manager";
            public const string CITY = "project_city";
            public const string PRICE_LIST = "project_pricelist";
            /// <summary>
            /// The four invoice address keys share "project_invoice_", and INVOICE_EMAIL further
            /// down shares that prefix too, so a starts-with test on it matches all five.
            /// </summary>
            public const string INVOICE_ADDRESS1 = "project_invoice_address1";
            public const string INVOICE_ADDRESS2 = "project_invoice_address2";
            public const string INVOICE_POST_CODE = "project_invoice_postcode";
            public const string INVOICE_CITY = "project_invoice_city";
            public const string STATUS1 = "project_status1";
            public const string STATUS2 = "project_status2";
            public const string STATUS4 = "project_status4";
            public const string STATUS5 = "project_status5";
            public const string STATUS6 = "project_status6";
            /// <summary>
            /// Project keeps plain BUYER_NAME, BUYER_PHONE and BUYER_EMAIL keys, while Workorder
            /// holds BUYER_EMAIL plus the "_separate" buyer variants.
            /// </summary>
            public const string BUYER_NAME = "project_buyername";
            public const string BUYER_PHONE = "project_buyerphone";
            public const string NOTES = "project_notes";
            public const string BUYER_EMAIL = "project_buyeremail";
            public const string INVOICE_MARKING = "project_invoicemarking";
            public const string RE_OPENED_BYSUPPLIER_INVOICE = "project_reopenedbysupplierinvoice";
            public const string INVOICE_EMAIL = "project_invoice_email";
            public const string CORPORATENO = "project_corporateno";
            public const string LATITUDE = "project_latitude";
            public const string LONGITUDE = "project_longitude";
            public const string COMMENT = "project_comment";
            public const string PRICE = "project_price";
            /// <summary>
            /// NO gives "project_no", a different key from PROJECT_NUMBER ("project_str_project")
            /// and CORPORATENO ("project_corporateno").
            /// </summary>
            public const string NO = "project_no";
            public const string CREATED = "project_created";
        }

        /// <summary>
        /// Vehicle keys are only the thirty custom text keys, each "vehicle_customtext" plus a
        /// number from 1 to 30.
        /// </summary>
        public class Vehicle
        {
            public const string CUSTOM_TEXT1 = "vehicle_customtext1";
            public const string CUSTOM_TEXT2 = "vehicle_customtext2";
            public const string CUSTOM_TEXT3 = "vehicle_customtext3";
            public const string CUSTOM_TEXT4 = "vehicle_customtext4";
            public const string CUSTOM_TEXT5 = "vehicle_customtext5";
            public const string CUSTOM_TEXT6 = "vehicle_customtext6";
            public const string CUSTOM_TEXT7 = "vehicle_customtext7";
            public const string CUSTOM_TEXT8 = "vehicle_customtext8";
            public const string CUSTOM_TEXT9 = "vehicle_customtext9";
            public const string CUSTOM_TEXT10 = "vehicle_customtext10";
            public const string CUSTOM_TEXT11 = "vehicle_customtext11";
            public const string CUSTOM_TEXT12 = "vehicle_customtext12";
            public const string CUSTOM_TEXT13 = "vehicle_customtext13";
            public const string CUSTOM_TEXT14 = "vehicle_customtext14";
            public const string CUSTOM_TEXT15 = "vehicle_customtext15";
            public const string CUSTOM_TEXT16 = "vehicle_customtext16";
            public const string CUSTOM_TEXT17 = "vehicle_customtext17";
            public const string CUSTOM_TEXT18 = "vehicle_customtext18";
            public const string CUSTOM_TEXT19 = "vehicle_customtext19";
            public const string CUSTOM_TEXT20 = "vehicle_customtext20";
            public const string CUSTOM_TEXT21 = "vehicle_customtext21";
            public const string CUSTOM_TEXT22 = "vehicle_customtext22";
            public const string CUSTOM_TEXT23 = "vehicle_customtext23";
            public const string CUSTOM_TEXT24 = "vehicle_customtext24";
            public const string CUSTOM_TEXT25 = "vehicle_customtext25";
            public const string CUSTOM_TEXT26 = "vehicle_customtext26";
            public const string CUSTOM_TEXT27 = "vehicle_customtext27";
            public const string CUSTOM_TEXT28 = "vehicle_customtext28";
            public const string CUSTOM_TEXT29 = "vehicle_customtext29";
            public const string CUSTOM_TEXT30 = "vehicle_customtext30";
        }

        /// <summary>
        /// Office, Company and ExternalSync each hold one key. ExternalSync's prefix
        /// "external_sync_" contains an underscore, unlike the one-word prefixes of most other
        /// classes.
        /// </summary>
        public class Office
        {
            public const string NAME = "office_name";
        }

        public class Company
        {
            public const string NAME = "company_name";
        }

        public class ExternalSync
        {
            public const string RESOURCETYPE = "external_sync_resourcetype";
        }

        /// <summary>
        /// Member names here use Pascal case (Breakminutes, LinePrice) where the other classes use
        /// upper case, but every value still starts with "timereport_".
        /// </summary>
        public class TimeReport
        {
            public const string Breakminutes = "timereport_breakminutes";
            public const string Button = "timereport_button";
            public const string Category = "timereport_category";
            public const string Created = "timereport_created";
            public const string Date = "timereport_date";
            public const string Description = "timereport_description";
            public const string Diary = "timereport_diary";
            public const string Endtime = "timereport_endtime";
            public const string Guideoption = "timereport_guideoption";
            public const string Id = "timereport_id";
            public const string Invoicetext = "timereport_invoicetext";
            /// <summary>
            /// The Line members all give values starting with "timereport_line_", for example
            /// LineQuantity gives "timereport_line_quantity".
            /// </summary>
            public const string LineArticleName = "timereport_line_articlename";
            public const string LineArticleNo = "timereport_line_articleno";
            public const string LineExclude = "timereport_line_exclude";
            public const string LineImportedArticleNo = "timereport_line_imported_articleno";
            public const string LineImportedName = "timereport_line_imported_name";
            public const string LineImportedSalaryArticleNo = "timereport_line_imported_salaryarticleno";
            public const string LineNoCost = "timereport_line_nocost";
            public const string LinePrice = "timereport_line_price";
            /// <summary>
            /// "timereport_line_pricebuy" is a prefix of both "timereport_line_pricebuysum" and
            /// "timereport_line_pricebuy_salesmancompany", so only an exact comparison keeps these
            /// three keys apart.
            /// </summary>
            public const string LinePricebuy = "timereport_line_pricebuy";
            public const string LinePricebuySalesmanCompany = "timereport_line_pricebuy_salesmancompany";
            public const string LinePricebuySum = "timereport_line_pricebuysum";
            public const string LinePriceSum = "timereport_line_pricesum";
            public const string LineQuantity = "timereport_line_quantity";
            public const string LineUnit = "timereport_line_unit";
            public const string LineVehicle = "timereport_line_vehicle";
            public const string Modified = "timereport_modified";
            public const string NextAttester = "timereport_nextattester";
            public const string Other = "timereport_other";
            public const string ReportedHoursCheck = "timereport_reportedhourscheck";
            public const string StartTime = "timereport_starttime";
            public const string Status = "timereport_status";
            public const string Salesman = "timereport_salesman";
            /// <summary>
            /// Status0 to Status5 are separate keys from Status: for example Status2 gives
            /// "timereport_status2".
            /// </summary>
            public const string Status0 = "timereport_status0";
            public const string Status1 = "timereport_status1";
            public const string Status2 = "timereport_status2";
            public const string Status3 = "timereport_status3";
            public const string Status4 = "timereport_status4";
            public const string Status5 = "timereport_status5";
            public const string Template = "timereport_template";
            public const string Vehicle = "timereport_vehicle";
            /// <summary>
            /// YearMonth gives "timereport_yearmonth" as one word, matching how Workorder writes
            /// "yearmonth".
            /// </summary>
            public const string YearMonth = "timereport_yearmonth";
            /// <summary>
            /// The value "timereport_split_reference" has an underscore that
            /// Workorder.SPLIT_REFERENCE ("workorder_splitreference") does not.
            /// </summary>
            public const string SplitReference = "timereport_split_reference";
            public const string Workorder = "timereport_workorder";
            public const string TrackingCount = "timereport_trackingcount";
            /// <summary>
            /// ExternalReference and ExternalSystem put an underscore after "external", unlike the
            /// Workorder keys "workorder_externalreference" and "workorder_externalsystem".
            /// </summary>
            public const string ExternalReference = "timereport_external_reference";
            public const string ExternalSystem = "timereport_external_system";
            public const string Comment = "timereport_comment";
        }
    }
}

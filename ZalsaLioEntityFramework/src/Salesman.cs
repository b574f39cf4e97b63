/*
 * Maps one row of the salesman table, named by the Table attribute, to an Entity Framework entity.
 * No property carries a Column attribute, so each property name is used as the column name. The
 * class holds only data: identity, contact details, login fields, working hours, status,
 * supplier-invoice settings, thirty numbered custom integer and text slots, and a Company
 * navigation property. Nearly every column other than id is nullable, so code reading an instance
 * has to expect nulls for rows that never set a value.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table of users. PK = id
    /// </summary>
    [Table("salesman")]
    public class Salesman
    {
        /// <summary>
        /// Primary key, found by Entity Framework's convention for a property named id; on a new
        /// instance it stays at int's default 0 unless something sets it.
        /// </summary>
        public int id { get; set; }

        public string str_corporateno { get; set; }

        public string str_name { get; set; }

        public string str_address1 { get; set; }

        public string str_address2 { get; set; }

        public string str_postcode { get; set; }

        public string str_city { get; set; }

        public string str_phone { get; set; }

        public string str_mobile { get; set; }

        public string str_fax { get; set; }

        public string str_email { get; set; }

        public string str_comment { get; set; }

        public string str_username { get; set; }

        public string str_defaultpage { get; set; }

        /// <summary>
        /// Mapped like every other column, with no conversion in this class, so a reader gets back
        /// exactly the stored value.
        /// </summary>
        public string pwd_password { get; set; }

        /// <summary>
        /// Nullable like most int columns here, so a null group is distinct from group 0 and
        /// comparisons must handle both.
        /// </summary>
        public int? int_group { get; set; }

        public string str_badge { get; set; }

        /// <summary>
        /// Both timestamps are nullable and nothing in this class sets them, so callers fill them
        /// when inserting or updating rows.
        /// </summary>
        public DateTime? time_created { get; set; }

        public DateTime? time_modified { get; set; }

        /// <summary>
        /// Kept as a nullable int, not a bool, and the class applies no filter on it, so any query
        /// that must skip rows marked here has to test it itself.
        /// </summary>
        public int? int_deleted { get; set; }

        public string str_deletereason { get; set; }

        public string str_policebadge { get; set; }

        public int? int_company { get; set; }

        /// <summary>
        /// Holds a plain id with no navigation property, so reading the referenced row takes a
        /// separate query.
        /// </summary>
        public int? int_supervisor { get; set; }

        public string str_employeenumber { get; set; }

        public int? int_office { get; set; }

        /// <summary>
        /// A whole-hour int alongside the decimal dec_hoursperweek and dec_hoursperday1 to
        /// dec_hoursperday7 columns below; the class keeps no link between them, so updating one
        /// leaves the others unchanged.
        /// </summary>
        public int? int_hoursperday { get; set; }

        public int? int_status { get; set; }

        public string str_status { get; set; }

        public int? int_statussort { get; set; }

        /// <summary>
        /// Despite the time_ prefix this column is a string, as are time_validuntil and
        /// time_quicklogin_validuntil, so any date format and parsing is up to the caller.
        /// </summary>
        public string time_statusreturn { get; set; }

        public string str_position { get; set; }

        public int? int_delegate { get; set; }

        public string str_cookiehash { get; set; }

        public string str_parameters { get; set; }

        public string str_image_contenttype { get; set; }

        public string time_validuntil { get; set; }

        public int? int_nopassword { get; set; }

        public string str_preset_manager { get; set; }

        public string str_preset_company { get; set; }

        public string str_preset_office { get; set; }

        public string str_preset_project1 { get; set; }

        public string str_quicklogin_hash { get; set; }

        public string time_quicklogin_validuntil { get; set; }

        public string str_login_iprange { get; set; }

        public int? int_lastworkordernotified { get; set; }

        public int? int_supplierinvoicereminderdays { get; set; }

        public int? int_attestlimit { get; set; }

        public int? int_attestsupervisor { get; set; }

        public int? int_supplierinvoicewaitingreminderdays { get; set; }

        public int? int_supplierinvoicereminder { get; set; }

        public int? int_alcotestrate { get; set; }

        public string str_gpssummary_default_comment { get; set; }

        public decimal? dec_hoursperweek { get; set; }

        public int? int_category { get; set; }

        /// <summary>
        /// Seven decimal day columns numbered 1 to 7; this class does not fix which number belongs
        /// to which weekday.
        /// </summary>
        public decimal? dec_hoursperday1 { get; set; }

        public decimal? dec_hoursperday2 { get; set; }

        public decimal? dec_hoursperday3 { get; set; }

        public decimal? dec_hoursperday4 { get; set; }

        public decimal? dec_hoursperday5 { get; set; }

        public decimal? dec_hoursperday6 { get; set; }

        public decimal? dec_hoursperday7 { get; set; }

        public int? int_salarytype { get; set; }

        public int? int_supplierinvoice_ocrnameattestexclude { get; set; }

        /// <summary>
        /// int_custom1 to int_custom30 and str_customtext1 to str_customtext30 are generic slots
        /// with no meaning in this class; because names map straight to columns, adding a slot
        /// needs a matching database column.
        /// </summary>
        public int? int_custom1 { get; set; }

        public int? int_custom2 { get; set; }

        public int? int_custom3 { get; set; }

        public int? int_custom4 { get; set; }

        public int? int_custom5 { get; set; }

        public int? int_custom6 { get; set; }

        public int? int_custom7 { get; set; }

        public int? int_custom8 { get; set; }

        public int? int_custom9 { get; set; }

        public int? int_custom10 { get; set; }

        public int? int_custom11 { get; set; }

        public int? int_custom12 { get; set; }

        public int? int_custom13 { get; set; }

        public int? int_custom14 { get; set; }

        public int? int_custom15 { get; set; }

        public int? int_custom16 { get; set; }

        public int? int_custom17 { get; set; }

        public int? int_custom18 { get; set; }

        public int? int_custom19 { get; set; }

        public int? int_custom20 { get; set; }

        public int? int_custom21 { get; set; }

        public int? int_custom22 { get; set; }

        public int? int_custom23 { get; set; }

        public int? int_custom24 { get; set; }

        public int? int_custom25 { get; set; }

        public int? int_custom26 { get; set; }

        public int? int_custom27 { get; set; }

        public int? int_custom28 { get; set; }

        public int? int_custom29 { get; set; }

        public int? int_custom30 { get; set; }

        public string str_customtext1 { get; set; }

        public string str_customtext2 { get; set; }

        public string str_customtext3 { get; set; }

        public string str_customtext4 { get; set; }

        public string str_customtext5 { get; set; }

        public string str_customtext6 { get; set; }

        public string str_customtext7 { get; set; }

        public string str_customtext8 { get; set; }

        public string str_customtext9 { get; set; }

        public string str_customtext10 { get; set; }

        public string str_customtext11 { get; set; }

        public string str_customtext12 { get; set; }

        public string str_customtext13 { get; set; }

        public string str_customtext14 { get; set; }

        public string str_customtext15 { get; set; }

        public string str_customtext16 { get; set; }

        public string str_customtext17 { get; set; }

        public string str_customtext18 { get; set; }

        public string str_customtext19 { get; set; }

        public string str_customtext20 { get; set; }

        public string str_customtext21 { get; set; }

        public string str_customtext22 { get; set; }

        public string str_customtext23 { get; set; }

        public string str_customtext24 { get; set; }

        public string str_customtext25 { get; set; }

        public string str_customtext26 { get; set; }

        public string str_customtext27 { get; set; }

        public string str_customtext28 { get; set; }

        public string str_customtext29 { get; set; }

        public string str_customtext30 { get; set; }

        public string str_oauth_identity { get; set; }

        public int? int_subscriptionflags { get; set; }

        public string str_iso_language { get; set; }

        public string str_portaladmin_userid { get; set; }

        /// <summary>
        /// Virtual navigation to a company entity; virtual lets Entity Framework lazy-load it when
        /// proxies are enabled, and otherwise it stays null unless the query includes it. No
        /// attribute here ties it to int_company.
        /// </summary>
        public virtual company Company { get; set; }

        /// <summary>
        /// str_external_id and str_external_system are a pair of plain strings; this class enforces
        /// neither their format nor their uniqueness.
        /// </summary>
        public string str_external_id { get; set; }

        public string str_external_system { get; set; }

        public string str_vismaonline_id { get; set; }
    }
}

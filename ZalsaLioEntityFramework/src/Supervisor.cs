/*
 * Maps supervisor rows with the same columns, in the same order, as the first part of Salesman up
 * to dec_hoursperweek, plus bin_image, which Salesman lacks. The two classes share no base type,
 * so a column added to one is not added to the other. Any code copying between them has to list
 * the fields by hand. The class has no Table attribute, so its table name comes from Entity
 * Framework's convention.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class supervisor
    {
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
        public string pwd_password { get; set; }
        public int? int_group { get; set; }
        public string str_badge { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_deleted { get; set; }
        public string str_deletereason { get; set; }
        public string str_policebadge { get; set; }
        public int? int_company { get; set; }
        /// <summary>
        /// A supervisor row can itself name a supervisor through this id, and no navigation
        /// property follows the link.
        /// </summary>
        public int? int_supervisor { get; set; }
        public string str_employeenumber { get; set; }
        public int? int_office { get; set; }
        public int? int_hoursperday { get; set; }
        public int? int_status { get; set; }
        public string str_status { get; set; }
        public int? int_statussort { get; set; }
        public string time_statusreturn { get; set; }
        public string str_position { get; set; }
        public int? int_delegate { get; set; }
        public string str_cookiehash { get; set; }
        public string str_parameters { get; set; }
        /// <summary>
        /// Holds image bytes beside str_image_contenttype; loading the entity brings the whole
        /// array along unless the query projects it out.
        /// </summary>
        public byte[] bin_image { get; set; }
        public string str_image_contenttype { get; set; }
        /// <summary>
        /// A string-typed validity time, like time_quicklogin_validuntil and time_statusreturn, so
        /// comparing it with the current time needs parsing by the caller.
        /// </summary>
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
    }
}

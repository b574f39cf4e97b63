/*
 * EF entity for a matter row: sender and reference, object and apartment, contact and site
 * details, links to office, company, category, manager and work order, a status, and created,
 * modified, closed and deadline times.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class matter
    {
        public int id { get; set; }
        public string str_sender { get; set; }
        public string str_reference { get; set; }
        public string str_object { get; set; }
        public string str_apartment { get; set; }
        public string str_description { get; set; }
        public DateTime? time_matter { get; set; }
        public string str_contactperson { get; set; }
        public string str_contactphone { get; set; }
        public string str_contactemail { get; set; }
        public string str_workingsite { get; set; }
        public string str_city { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        /// <summary>
        /// time_closed and time_deadline are nullable, so code reading them must handle rows where
        /// they are not set.
        /// </summary>
        public DateTime? time_closed { get; set; }
        public DateTime? time_deadline { get; set; }
        public int? int_office { get; set; }
        public int? int_company { get; set; }
        public int? int_category { get; set; }
        public string str_comment { get; set; }
        public int? int_type { get; set; }
        public int? int_manager { get; set; }
        public int? int_workorder { get; set; }
        public int? int_status { get; set; }
        public string str_invoice_name { get; set; }
        public string str_no { get; set; }
        public int? int_deleted { get; set; }
        /// <summary>
        /// str_hash is a plain string column; this class does not compute it.
        /// </summary>
        public string str_hash { get; set; }
    }
}

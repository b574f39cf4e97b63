/*
 * Holds one imported project row as plain settable properties; only id is non-nullable.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_project (project)
    /// </summary>
    public class imported_project
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        public string str_code_of_project { get; set; }
        public string str_name { get; set; }
        /// <summary>
        /// The beginning, end and closure dates are strings, not DateTime, so they keep the
        /// imported format and compare only as text unless a consumer parses them; text ordering
        /// puts "10" before "9".
        /// </summary>
        public string str_date_of_beginning { get; set; }
        public string str_date_of_end { get; set; }
        public string str_date_of_closure { get; set; }
        public string str_responsible_of_project { get; set; }
        public string str_customer_number { get; set; }
        public string str_customer_name { get; set; }
        public string str_our_order_number { get; set; }
        public string str_customer_order_number { get; set; }
        public string str_customer_reference_name { get; set; }
        public string str_telephone { get; set; }
        public string str_fax { get; set; }
        /// <summary>
        /// The two workplace notes and the four numbered notes are separate free-text columns with
        /// no length limit declared here.
        /// </summary>
        public string str_note_about_workplace { get; set; }
        public string str_note_about_workplace2 { get; set; }
        public string str_note1 { get; set; }
        public string str_note2 { get; set; }
        public string str_note3 { get; set; }
        public string str_note4 { get; set; }
        public string str_chart_of_accounts_type { get; set; }
        public int? int_closed { get; set; }
        /// <summary>
        /// Unlike the three date strings above, time_created and time_modified are typed DateTime?,
        /// so these two hold real date values or null.
        /// </summary>
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_nodelete { get; set; }
        public Guid? guid_id { get; set; }
    }
}

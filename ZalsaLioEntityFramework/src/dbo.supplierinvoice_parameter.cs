/*
 * Carries one set of nullable invoice parameters as plain properties with no logic. A new instance
 * has id 0 and everything else null.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class supplierinvoice_parameter
    {
        public int id { get; set; }
        public Nullable<int> int_company { get; set; }
        public Nullable<int> int_exclude { get; set; }
        public Nullable<int> int_documentno { get; set; }
        /// <summary>
        /// Typed Nullable&lt;decimal&gt;, not int, so it holds fractions such as 12.5 and assigns
        /// to supplierinvoice_line.dec_chargepercent without a cast.
        /// </summary>
        public Nullable<decimal> int_chargepercent { get; set; }
        public Nullable<int> int_invoiced { get; set; }
        public Nullable<int> int_preinvoice { get; set; }
        public Nullable<int> int_category { get; set; }
        public Nullable<int> int_project0 { get; set; }
        public Nullable<int> int_project1 { get; set; }
        public Nullable<int> int_project2 { get; set; }
        public Nullable<decimal> dec_invoicesum { get; set; }
        public Nullable<int> int_workorder { get; set; }
        public string str_invoicetext { get; set; }
        public string str_account_number { get; set; }
    }
}

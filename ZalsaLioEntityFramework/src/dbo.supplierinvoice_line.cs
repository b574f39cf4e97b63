/*
 * Holds one supplier invoice line as a flat set of settable properties with no methods, so any
 * rule about amounts, accruals or locking is kept elsewhere. Every field except id is nullable or
 * a string, so a new line has id 0 and every other value null. Charge percent, max charge,
 * overhead percent, article number and exclude share names and types with supplierinvoice_config,
 * but nothing here copies them across.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class supplierinvoice_line
    {
        public int id { get; set; }
        public Nullable<int> int_supplierinvoice { get; set; }
        public string str_account_number { get; set; }
        public string str_profit_centre { get; set; }
        public string str_project { get; set; }
        /// <summary>
        /// Summing amounts with + gives null as soon as one line's dec_amount is null; for example,
        /// 250m + null is null.
        /// </summary>
        public Nullable<decimal> dec_amount { get; set; }
        public Nullable<int> int_lineno { get; set; }
        public string str_auto { get; set; }
        public Nullable<int> int_insertspcs { get; set; }
        public Nullable<int> int_locked { get; set; }
        public string str_account_text { get; set; }
        /// <summary>
        /// These three project fields are Nullable&lt;long&gt;, whereas supplierinvoice_parameter
        /// and vehicle use Nullable&lt;int&gt; for the same names. Copying them there needs an
        /// explicit cast, which overflows above int.MaxValue.
        /// </summary>
        public Nullable<long> int_project0 { get; set; }
        public Nullable<long> int_project1 { get; set; }
        public Nullable<long> int_project2 { get; set; }
        public Nullable<int> int_sessionid { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public Nullable<int> int_workorder { get; set; }
        public Nullable<decimal> dec_quantity { get; set; }
        public Nullable<System.DateTime> time_accrual_start_date { get; set; }
        public Nullable<int> int_accrual_months { get; set; }
        public Nullable<int> int_preinvoice { get; set; }
        public string str_accrual_counter_account { get; set; }
        public string str_accrual_counter_project { get; set; }
        public string str_accrual_counter_profitcentre_code { get; set; }
        public Nullable<int> int_exclude { get; set; }
        public Nullable<decimal> dec_chargepercent { get; set; }
        public Nullable<int> int_category { get; set; }
        public Nullable<decimal> dec_invoicesum { get; set; }
        public string str_invoicetext { get; set; }
        public Nullable<decimal> dec_maxcharge { get; set; }
        public Nullable<decimal> dec_overheadpercent { get; set; }
        public string str_article_no { get; set; }
    }
}

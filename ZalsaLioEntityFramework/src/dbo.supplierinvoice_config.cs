/*
 * Carries one configuration row as settable properties with no behaviour. Every field except id is
 * nullable or a string, so a new instance starts with id 0 and all other values null.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class supplierinvoice_config
    {
        public int id { get; set; }
        public Nullable<int> int_company { get; set; }
        public string str_no { get; set; }
        public Nullable<int> int_project { get; set; }
        public string str_account_number { get; set; }
        /// <summary>
        /// Lifted arithmetic on these nullable decimals yields null if any operand is null; for
        /// example, 100m * null is null, not 0.
        /// </summary>
        public Nullable<decimal> dec_chargepercent { get; set; }
        public Nullable<decimal> dec_maxcharge { get; set; }
        public Nullable<decimal> dec_overheadpercent { get; set; }
        public string str_article_no { get; set; }
        public Nullable<int> int_exclude { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
    }
}

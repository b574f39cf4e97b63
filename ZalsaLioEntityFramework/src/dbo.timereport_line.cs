/*
 * Holds one time report line as flat settable properties with no behaviour: article and name,
 * several quantities, unit, prices, discount, imported values and flags. Every field except id is
 * nullable or a string, so a new line has id 0 and everything else null.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class timereport_line
    {
        public int id { get; set; }
        public Nullable<int> int_timereport { get; set; }
        public Nullable<int> int_line_no { get; set; }
        public string str_article_no { get; set; }
        public string str_name { get; set; }
        /// <summary>
        /// Quantity, tracking quantity, adjusted quantity and invoice quantity are four independent
        /// values, and none is derived from another here. Arithmetic across them gives null if any
        /// one is null.
        /// </summary>
        public Nullable<decimal> dec_quantity { get; set; }
        public Nullable<decimal> dec_trackingquantity { get; set; }
        /// <summary>
        /// int_unit and str_unit are stored separately, and nothing here keeps the number and the
        /// text in step.
        /// </summary>
        public Nullable<int> int_unit { get; set; }
        public string str_unit { get; set; }
        public Nullable<decimal> dec_price { get; set; }
        public Nullable<decimal> dec_pricebuy { get; set; }
        public Nullable<int> int_producttype { get; set; }
        public Nullable<int> int_exclude { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public string str_imported_articleno { get; set; }
        public string str_imported_name { get; set; }
        public Nullable<int> int_nocost { get; set; }
        public Nullable<decimal> dec_discount { get; set; }
        public Nullable<decimal> dec_adjustedquantity { get; set; }
        public Nullable<int> int_adjusted { get; set; }
        public string str_imported_salaryarticleno { get; set; }
        public Nullable<int> int_supplier { get; set; }
        public Nullable<int> int_imported_edinote { get; set; }
        public Nullable<int> int_flags { get; set; }
        public Nullable<int> int_vehicle { get; set; }
        public Nullable<int> int_sessionid { get; set; }
        public Nullable<int> int_copyid { get; set; }
        public string str_matrixdata { get; set; }
        public Nullable<decimal> dec_invoicequantity { get; set; }
    }
}

/*
 * Read model holding invoice, customer, bookkeeping and payment fields. It has no Table attribute,
 * so its mapped name comes from the context's conventions or configuration.
 */
namespace ZalsaLio.EntityFramework
{
    public class invoiceview
    {
        public int? int_documentno { get; set; }
        public int? int_company { get; set; }
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        public string time_invoicedate { get; set; }
        public string str_invoicetype { get; set; }
        public decimal? dec_sum { get; set; }
        public string str_customername { get; set; }
        public string str_bookkeepingstatus { get; set; }
        /// <summary>
        /// int_bookkeepingstatus is the only non-nullable column here, so a null in the source
        /// cannot be materialized into it.
        /// </summary>
        public int int_bookkeepingstatus { get; set; }
        public string str_project { get; set; }
        public string time_invoicemonth { get; set; }
        public string str_due_date { get; set; }
        public string time_paid { get; set; }
        public decimal? dec_debt { get; set; }
    }
}

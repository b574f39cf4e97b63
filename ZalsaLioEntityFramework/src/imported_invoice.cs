/*
 * Holds one imported sales-invoice header as plain settable properties, with only id non-nullable.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_invoice (sales invoice)
    /// </summary>
    public class imported_invoice
    {
        public int? int_documentno { get; set; }
        public int? int_company { get; set; }
        /// <summary>
        /// The invoice, paid and due dates are strings, not DateTime, so no date format is enforced
        /// here and each consumer has to parse them.
        /// </summary>
        public string time_invoicedate { get; set; }
        public string str_customername { get; set; }
        public string str_invoicetype { get; set; }
        public decimal? dec_sum { get; set; }
        public string time_paid { get; set; }
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        public int? int_nodelete { get; set; }
        public string str_due_date { get; set; }
        public int? int_canceled { get; set; }
        public int id { get; set; }
        public Guid? guid_id { get; set; }
        /// <summary>
        /// dec_sum, dec_total and dec_invoice_total are separate nullable amounts, and none is
        /// computed from another in this type.
        /// </summary>
        public decimal? dec_total { get; set; }
        public decimal? dec_invoice_total { get; set; }
        public string str_project { get; set; }
    }
}

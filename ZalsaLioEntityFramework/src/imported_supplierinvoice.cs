/*
 * Holds one imported supplier-invoice row as plain settable properties, with only id non-nullable.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_supplierinvoice (supplier invoice and journal documents)
    /// </summary>
    public class imported_supplierinvoice
    {
        /// <summary>
        /// The three project slots, numbered from 0, are separate nullable integers, and
        /// str_project is a further text column beside them.
        /// </summary>
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        public int? int_documentno { get; set; }
        public int? int_company { get; set; }
        /// <summary>
        /// The invoice date and paid date are strings, so no format is enforced and consumers have
        /// to parse them.
        /// </summary>
        public string time_supplierinvoicedate { get; set; }
        public string str_suppliername { get; set; }
        public string str_supplierinvoicetype { get; set; }
        public decimal? dec_sum { get; set; }
        public string str_supplierinvoiceno { get; set; }
        public int? int_nodelete { get; set; }
        public string time_paid { get; set; }
        public int id { get; set; }
        public Guid? guid_id { get; set; }
        public decimal? dec_total { get; set; }
        public decimal? dec_invoice_total { get; set; }
        public string str_project { get; set; }
    }
}

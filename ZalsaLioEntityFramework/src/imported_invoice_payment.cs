/*
 * Holds one imported sales-invoice payment row; only id is non-nullable, and the payment date is a
 * string, so its format is not checked here.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_invoice_payment (sales invoice)
    /// </summary>
    public class imported_invoice_payment
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        public decimal? dec_sum { get; set; }
        public int? int_documentno { get; set; }
        public string time_payment_date { get; set; }
        public int? int_nodelete { get; set; }
        public int? int_rownum { get; set; }
        public int? int_reference { get; set; }
        public Guid? guid_payment { get; set; }
    }
}

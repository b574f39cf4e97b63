using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_supplierinvoice_payment (supplier invoice and journal documents)
    /// </summary>
    public class imported_supplierinvoice_payment
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        public decimal? dec_sum { get; set; }
        /// <summary>
        /// A plain int with no navigation property.
        /// </summary>
        public int? int_documentno { get; set; }
        /// <summary>
        /// The payment date is text, not DateTime, so it is neither parsed nor checked at this
        /// layer.
        /// </summary>
        public string time_payment_date { get; set; }
        public int? int_nodelete { get; set; }
        public int? int_rownum { get; set; }
        public string str_subtype { get; set; }
        public int? int_reference { get; set; }
        public Guid? guid_payment { get; set; }
    }
}

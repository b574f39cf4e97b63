using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_pricelist (sales price)
    /// </summary>
    public class imported_pricelist
    {
        public int id { get; set; }
        public string str_no { get; set; }
        public string str_name { get; set; }
        public int? int_company { get; set; }
        /// <summary>
        /// A nullable int rather than bool, so null or any integer can be stored.
        /// </summary>
        public int? int_nodelete { get; set; }
        public Guid? guid_id { get; set; }
        public string str_note { get; set; }
    }
}

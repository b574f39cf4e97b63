/*
 * Holds one imported price row: a price-list code, an item number as text, an optional price and
 * an optional validity range, with only id non-nullable.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class imported_price
    {
        public string str_pricelist { get; set; }
        public string str_no { get; set; }
        public decimal? dec_price { get; set; }
        public int? int_company { get; set; }
        public int? int_nodelete { get; set; }
        public Guid? guid_id { get; set; }
        public int id { get; set; }
        public DateTime? date_start { get; set; }
        public DateTime? date_end { get; set; }
        public DateTime? date_modified { get; set; }
    }
}

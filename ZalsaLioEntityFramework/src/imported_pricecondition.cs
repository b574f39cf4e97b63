/*
 * Holds one imported price-condition row as plain settable properties; only id is non-nullable.
 */
namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into 't_pricecondition' (sales price condition)
    /// </summary>
    public class imported_pricecondition
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        public string str_pricelist { get; set; }
        public string str_pricelist_base { get; set; }
        public string str_no { get; set; }
        /// <summary>
        /// A discount and a price can both be set on one row, and int_discount_in_price is an
        /// integer rather than a bool, so any value is stored as given.
        /// </summary>
        public decimal? dec_discount { get; set; }
        public decimal? dec_price { get; set; }
        public string str_customer_no { get; set; }
        public int? int_category { get; set; }
        public int? int_discount_in_price { get; set; }
    }
}

/*
 * A currency code paired with an integer price, listed under Product.currencies.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Currency {
        public string currency { get; set; }
        public int price { get; set; }
    }
}

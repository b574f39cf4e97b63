/*
 * One line of an Order: quantity, prices and discount as double, purchaseCost as nullable decimal,
 * plus productId, orderId and an embedded Product.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class OrderRow {
        public decimal? purchaseCost { get; set; }
        public int id { get; set; }
        public double quantity { get; set; }
        public double price { get; set; }
        public double discount { get; set; }
        public List<Custom> custom { get; set; }
        public int productId { get; set; }
        public int sortId { get; set; }
        public double listPrice { get; set; }
        public Product product { get; set; }
        public int orderId { get; set; }
    }
}

/*
 * Order list envelope with the same three members, though it does not implement IResponse.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Upsales.Models.Response.Order {
    public class OrderList {
        public List<Models.Order> data { get; set; }
        public Error error { get; set; }
        public Metadata metadata { get; set; }
    }
}

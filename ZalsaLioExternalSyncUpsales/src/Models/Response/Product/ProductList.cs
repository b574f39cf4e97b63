/*
 * Product list envelope; Import.Article reads data and metadata.total from each page.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Upsales.Models.Response.Product {
    public class ProductList : IResponse<List<Models.Product>> {
        public List<Models.Product> data { get; set; }
        public Error error { get; set; }
        public Metadata metadata { get; set; }
    }
}

/*
 * Data shapes for KlarPris responses: the wholesalers available to a customer, and product search
 * results with per-wholesaler prices. KlarPrisApiClient fills lists of CustomerWholeSaler from
 * JSON, matching properties to fields by name through Json.NET.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace ZalsaLio.ExternalSync.KlarPris.ApiClient.Import
{
    public class CustomerWholeSaler
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public bool TrialAvailable { get; set; }
        public string ImageUrl { get; set; }
        public bool HasLogin { get; set; }
    }

    public class PriceItem
    {
        public int WholesalerId { get; set; }
        public string Group { get; set; }
        public decimal ListPrice { get; set; }
        public decimal Price { get; set; }
        public string Unit { get; set; }
    }

    public class Product
    {
        public string Number { get; set; }
        public string Description { get; set; }
        public string Ean { get; set; }
        public string ManufacturerLogo { get; set; }
        /// <summary>
        /// One product can carry several prices, each tied to a wholesaler through WholesalerId.
        /// </summary>
        public IEnumerable<PriceItem> Prices { get; set; }
        public string ImageUrl { get; set; }
    }
}

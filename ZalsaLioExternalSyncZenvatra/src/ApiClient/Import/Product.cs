using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import
{
    public class Product
    {
        /// <summary>
        /// Artikelnummber.
        /// </summary>
        public string Number { get; set; }

        /// <summary>
        /// Benämning
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// EAN or unique Manufacturer number.
        /// </summary>
        public string Ean { get; set; }
        public string ManufacturerLogo { get; set; }
        /// <summary>
        /// Must be non-null when mapped, since FirstOrDefault on null throws.
        /// </summary>
        public IEnumerable<PriceItem> Prices { get; set; }
        public string ImageUrl { get; set; }
    }
}

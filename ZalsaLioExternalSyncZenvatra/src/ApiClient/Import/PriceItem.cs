using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import
{
    /// <summary>
    /// ListPrice becomes the article's Price, and Price becomes PriceBuy.
    /// </summary>
    public class PriceItem
    {
        /// <summary>
        /// The wholesaler id
        /// </summary>
        public int WholesalerId { get; set; }

        /// <summary>
        /// Name of the group.
        /// </summary>
        public string Group { get; set; }

        /// <summary>
        /// List price.
        /// </summary>
        public decimal ListPrice { get; set; }

        /// <summary>
        /// Price for client.
        /// </summary>
        public decimal Price { get; set; }

        /// <summary>
        /// Unit eg. ST
        /// </summary>
        public string Unit { get; set; }
    }
}

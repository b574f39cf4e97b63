namespace ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import
{
    /// <summary>
    /// Appended directly to the root URL as Endpoint.TopPath.
    /// </summary>
    public static class Paths
    {
        /// <summary>
        /// The path to get the wholesalers by
        /// </summary>
        public const string GETWHOLESALERS = "GetCustomerWholesalers";

        /// <summary>
        /// The path to search products by
        /// </summary>
        public const string PRODUCTSEARCH = "SearchProducts";
    }
}

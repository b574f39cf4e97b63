/*
 * Holds path segments appended to the KlarPris base URL as an Endpoint's TopPath.
 */
namespace ZalsaLio.ExternalSync.KlarPris.ApiClient.Import
{
    public static class Paths
    {
        public const string GETWHOLESALERS = "GetCustomerWholesalers";
        public const string PRODUCTSEARCH = "SearchProducts";
    }
}
